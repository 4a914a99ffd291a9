/*
 * Gathers the values found under paths listed in the akn map into aggregates on top of the indexed
 * stream. When a start event reaches a mapped path, WriteStart pushes a scope on a JsonScopeStack
 * and adds each nested start to every open scope; WriteEnd adds name/value ends and writes the
 * collected value through o.q under the mapped name when the closing "]" or "}" empties the
 * innermost scope. Initialize seeds pendingFields with the map's keys, and Emit removes keys as
 * plain values arrive. SetName, WriteStart and WriteEnd do nothing once an exception has been
 * stored in b.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
    /// <summary>
    /// pendingFields holds the mapped keys Emit has not yet seen, with empty strings as values.
    /// trackFields gates scope opening in WriteStart. scopes holds the open aggregates, with the
    /// innermost path as CurrentName. currentName and IsPending carry one name/value pair from
    /// SetName and WriteEnd into Emit.
    /// </summary>
    class JsonStreamAggregates : JsonStreamIndexed
    {

        /// @exclude @hide @nodoc
        private bool suspended = false;
        /// @exclude @hide @nodoc
        private bool trackFields = false;
        /// @exclude @hide @nodoc
        private ObjectMap pendingFields = null;
        /// @exclude @hide @nodoc
        private JsonScopeStack scopes = new JsonScopeStack();
        /// @exclude @hide @nodoc
        string currentName = null;
        /// @exclude @hide @nodoc
        internal bool IsPending = false;


        /// @exclude @hide @nodoc
        public JsonStreamAggregates(IRequestContext e) : base(e)
        {
        }

        /// @exclude @hide @nodoc
        public override void Initialize(ObjectMap e)
        {
            base.Initialize(e);
            KeyEnumerator k;

            // When L is false, no key list is built and trackFields is cleared, so WriteStart
            // never opens a scope.
            if (L)
            {
                pendingFields = new ObjectMap(akn.A());
                for (k = akn.F(); k.HasMoreElements(); )
                {
                    pendingFields.p(k.NextElement(), "");
                }
                trackFields = true;
            } else {
                trackFields = false;
            }
        }

        /// @exclude @hide @nodoc
        public override void SetName(string e)
        {
            // Once b holds an exception, the call is ignored.
            if (b != null)
            {
            }
            else
            {
                base.SetName(e);
                try
                {
                    // A name is recorded only inside an open aggregate; outside one, currentName
                    // stays null.
                    if (!scopes.IsEmpty())
                    {
                        this.currentName = e;
                    }
                }
                catch (System.Exception k)
                {
                    b = k;
                }
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteStart(string e)
        {
            string k;
            string l;
            if (b != null)
            {
            }
            else
            {
                base.WriteStart(e);
                // The method continues only when o.X() holds or suspended is true.
                if (!(o.X() || suspended))
                {
                    return;
                }
                // With akz set, a start whose V has exactly the length of o.d() is skipped unless
                // JsonStreamContext.m holds for the last entry of N.
                if (akz && V.K() == o.d().Length && !JsonStreamContext.m(base.N, base.N.M() - 1))
                {
                    return;
                }
                try
                {
                    if (trackFields)
                    {
                        if (akz || aky)
                        {
                            // k is the current V path. A mapped k opens a scope unless the current
                            // scope's name already starts with k, so a start below an open
                            // aggregate does not stack a second scope for the same prefix. Opening
                            // a scope drops pendingFields while trackFields stays set.
                            k = O.y(V);

                            if (akn.ContainsKey(k))
                            {
                                if (scopes.IsEmpty() || !scopes.CurrentName().StartsWith(k))
                                {
                                    scopes.PushScope(k);
                                    pendingFields = null;
                                }
                            }
                            else if (scopes.IsEmpty() && (aky || JsonStreamContext.m(base.N, base.N.M() - 1)) && akn.ContainsKey(k + '/' + JsonStreamContext.akl))
                            {
                                // At top level, an unmapped path still opens a scope when the path
                                // plus '/' plus JsonStreamContext.akl is mapped, and the scope is
                                // named by that longer key.
                                k = k + '/' + JsonStreamContext.akl;
                                scopes.PushScope(k);
                                pendingFields = null;
                            }

                            // For indexed maps the PathBuffer path is checked as well; here only
                            // an equal name, not a prefix, suppresses the push.
                            if (IsIndexed)
                            {
                                l = O.y(PathBuffer);
                                if (akn.ContainsKey(l))
                                {
                                    if (scopes.IsEmpty() || !scopes.CurrentName().Equals(l))
                                    {
                                        scopes.PushScope(l);
                                        pendingFields = null;
                                    }
                                }
                            }
                        }

                        // Every open scope receives the entry two below the top of N: appended for
                        // akz starts, added as a value for aky starts.
                        if (!scopes.IsEmpty())
                        {
                            if (akz)
                            {
                                scopes.AppendToAllScopes(base.N.S(base.N.M() - 2));
                            }
                            else if (aky)
                            {
                                scopes.AddValueToAll(base.N.S(base.N.M() - 2));
                            }
                        }
                    }
                }
                catch (System.Exception m)
                {
                    b = m;
                }
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteEnd(string e)
        {
            if (b != null)
            {
            }
            else
            {
                try
                {
                    if (!scopes.IsEmpty())
                    {
                        // "]" and "}" close each scope. When the innermost scope is then empty,
                        // its gathered value is written via o.q under the name akn gives for its
                        // path, and the scope is popped. Only "]" also clears akw.
                        if (e.Equals("]"))
                        {
                            this.scopes.CloseAll();
                            if (this.scopes.IsTopEmpty())
                            {
                                o.q(this.scopes.CurrentName(), (string)akn.O(this.scopes.CurrentName()), this.scopes.GetCurrentValue());
                                this.scopes.PopScope();
                                akw = false;
                            }
                        }
                        else if (e.Equals("}"))
                        {
                            this.scopes.EndAll();
                            if (this.scopes.IsTopEmpty())
                            {
                                o.q(this.scopes.CurrentName(), (string)akn.O(this.scopes.CurrentName()), this.scopes.GetCurrentValue());
                                this.scopes.PopScope();
                            }
                        }
                        else if (ErrorContext.fY(e) ||
                        (base.N.Q() != 0 &&
                        base.N.Q() != 1))
                        {
                            // For other ends (ErrorContext.fY(e) holds, or N.Q() is neither 0 nor
                            // 1), e is added with currentName to every open scope. IsPending is
                            // then set for the duration of base.WriteEnd.
                            if (!this.scopes.IsTopEmpty())
                            {
                                this.scopes.AddPairToAll(e, this.currentName);
                                this.IsPending = true;
                            }
                        }
                    }
                    base.WriteEnd(e);
                }
                catch (System.Exception k)
                {
                    b = k;
                }
                finally
                {
                    // This runs after an exception too, so neither a name nor the pending flag
                    // carries over into the next event.
                    this.currentName = null;
                    this.IsPending = false;
                }
            }
        }

        /// @exclude @hide @nodoc
        protected internal override void Emit(string e)
        {
            int k;
            string l;
            // While a pair is pending, a value at an array tail is written directly when
            // PathBuffer plus the last index in N is mapped; for example, "list" with index 2
            // gives "list[2]". This branch does not call base.Emit.
            if (IsPending && ErrorContext.fY(e))
            {
                if (EndsWithArray)
                {
                    k = base.N.M() - 1;
                    l = O.y(PathBuffer) + '[' + base.N.u(k) + ']';
                    if (akn.ContainsKey(l))
                    {
                        o.q(l, (string)akn.O(l), base.E);
                    }
                }
            }
            else
            {
                // Both the V path and, for indexed maps, the PathBuffer path are struck off. For
                // example, with "a" and "b/c" left, emitting at "a" leaves one key; emitting at
                // "b/c" then empties the map, so pendingFields becomes null and trackFields false,
                // and WriteStart stops opening scopes.
                if (trackFields && pendingFields != null && pendingFields.A() > 0)
                {
                    string key = O.y(V);
                    if (pendingFields.ContainsKey(key))
                    {
                        pendingFields.Remove(key);
                    }
                    if (IsIndexed)
                    {
                        string key2 = O.y(PathBuffer);
                        if (pendingFields.ContainsKey(key2))
                        {
                            pendingFields.Remove(key2);
                        }
                    }
                    if (pendingFields.A() == 0)
                    {
                        pendingFields = null;
                        trackFields = false;
                    }
                }
                base.Emit(e);
            }
        }

    }
}

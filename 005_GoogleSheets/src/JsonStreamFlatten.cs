/*
 * Flattens the JSON found below the root path o.d() into single key/value writes. Nested
 * structures are tracked as scopes on pathTracker, and flattened key text is built as a stack of
 * segments in valueBuffer. WriteStart opens scopes and pushes key segments, SetName collects field
 * names while a scope is open, and WriteEnd stores values through StoreValue and pops the matching
 * segment. Emit writes plain values to o.u only when no scope is open. MaxDepth limits which array
 * indices become part of a key, and Initialize throws on every call, so this stream takes no
 * element map.
 */
using System;
using GoogleSheets;

namespace GoogleSheets
{
    /// <summary>
    /// pathTracker holds the open scopes and nameBuffer the field names gathered while one is open.
    /// valueBuffer holds the key text; valueOffsets records where each of its segments begins, and
    /// valueTop indexes the last segment, with -1 meaning none.
    /// </summary>
    class JsonStreamFlatten : JsonStreamBase
    {
        /// @exclude @hide @nodoc
        protected internal int MaxDepth = 0;
        /// @exclude @hide @nodoc
        protected internal bool IsTopLevel = true;
        /// @exclude @hide @nodoc
        protected internal JsonScopeStack pathTracker = new JsonScopeStack();
        /// @exclude @hide @nodoc
        protected internal TextBuilder nameBuffer = new TextBuilder();
        /// @exclude @hide @nodoc
        protected internal TextBuilder valueBuffer = new TextBuilder();
        /// @exclude @hide @nodoc
        private int[] valueOffsets = new int[64];
        /// @exclude @hide @nodoc
        private int valueTop = -1;
        
        /// @exclude @hide @nodoc
        public JsonStreamFlatten(IRequestContext e) : base(e)
        {
            o.d(true);
        }

        /// @exclude @hide @nodoc
        public override KeyIndexMap<string,string> GetElementMap()
        {
            KeyIndexMap<string,string> e = o.p();
            return e;
        }

        /// @exclude @hide @nodoc
        public override void Initialize(ObjectMap e)
        {
            // Every call throws, so an element map can never be installed on this stream.
            throw new ApiException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
        }

        /// @exclude @hide @nodoc
        public override void SetName(string e)
        {
            base.SetName(e);
            try
            {
                // Names are kept only inside a tracked scope; WriteEnd's finally block clears the
                // buffer after each end.
                if (!pathTracker.IsEmpty())
                {
                    nameBuffer.Append(e);
                }

            }
            catch (System.Exception k)
            {
                b = k;
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteStart(string e)
        {
            int l;
            bool aa;

            if (b != null)
            {
            }
            else
            {
                base.WriteStart(e);
                aa = o.X();
                if (!aa)
                {
                    return;
                }
                // Under J, an akz start whose V has exactly the root's length is not tracked.
                aa = (J && akz && o.X() && this.V.K() == (o.d().Length));
                if (aa)
                {
                    return;
                }
                try
                {
                    aa = !pathTracker.IsEmpty();
                    if (!aa)
                    {
                        // With no scope open, only starts deeper than the root open one. aky
                        // starts do so only when IsTopLevel is false; akz starts always do. With
                        // MaxDepth set, an akz start also begins the key text: "/" plus the entry
                        // two below the top of N if text exists, otherwise the whole of V.
                        if (aky && !IsTopLevel)
                        {
                            if (this.V.K() > o.d().Length)
                            {
                                pathTracker.PushScope(this.V.ToString());
                            }
                        }
                        else if (akz)
                        {
                            if (this.V.K() > o.d().Length)
                            {
                                pathTracker.PushScope(this.V.ToString());

                                if (HasMaxDepth())
                                {
                                    if (valueBuffer.K() > 0)
                                    {
                                        PushValueSegment("/" + N.S(N.M() - 2));
                                    } else {
                                        PushValueSegment(this.V.ToString());
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        if(valueBuffer.K() > 0)
                        {
                            if (akz || aky)
                            {
                                l = N.M() - 2;
                                // Steps back past entries for which JsonStreamContext.m holds, to
                                // find the nearest entry that decides the segment.
                                while (JsonStreamContext.m(N, l))
                                {
                                    l--;
                                }
                                // Within the depth limit, a "[" entry adds "[index]" (index 4
                                // gives "[4]") and any other entry adds an empty segment, so each
                                // start pushes exactly one segment for WriteEnd to pop. Beyond the
                                // limit, the key text and its segment stack are discarded.
                                if (WithinDepth(N.u(l)))
                                {
                                    if (N.S(l).Equals("["))
                                    {
                                        PushValueSegment("[" + N.u(l) + "]");
                                    } else {
                                        PushValueSegment("");
                                    }
                                    // At most two scopes are open; the second is named by the key
                                    // text built so far.
                                    if (pathTracker.GetCount() < 2)
                                    {
                                        if (aky && !IsTopLevel)
                                        {
                                            pathTracker.PushScope(valueBuffer.ToString()); 
                                        } else if (akz && HasMaxDepth()) {
                                            pathTracker.PushScope(valueBuffer.ToString()); 
                                        }
                                    }
                                } else {
                                    valueTop = -1;
                                    valueBuffer.t(0);
                                }
                            } else {
                                // Starts that are neither akz nor aky add "/" plus e.
                                PushValueSegment("/" + e);
                            }
                        }
                    }
                    aa = pathTracker.IsEmpty();
                    if (!aa)
                    {
                        // Every open scope receives the entry two below the top of N.
                        if (akz)
                        {
                            pathTracker.AppendToAllScopes(N.S(N.M() - 2));
                        }
                        else if (aky)
                        {
                            pathTracker.AddValueToAll(N.S(N.M() - 2));
                        }
                    }
                }
                catch (System.Exception z)
                {
                    b = z;
                }
            }
        }

        /// @exclude @hide @nodoc
        public override void WriteEnd(string e)
        {
            bool l;
            int z;
            try
            {
                // l decides both the indexed store below and whether a key segment is popped at
                // the end.
                l = ErrorContext.fY(e);
                if(!pathTracker.IsEmpty())
                {
                    // "]" or "}" writes the innermost scope's value through StoreValue once
                    // CloseAll or EndAll leaves it empty, then pops it. Only "]" clears akw.
                    if (e.Equals("]"))
                    {
                        this.pathTracker.CloseAll();
                        if (this.pathTracker.IsTopEmpty())
                        {
                            StoreValue(pathTracker.CurrentName(), pathTracker.GetCurrentValue());
                            pathTracker.PopScope();
                            akw = false;
                        }
                    }
                    else if (e.Equals("}"))
                    {
                        pathTracker.EndAll();
                        if (pathTracker.IsTopEmpty())
                        {
                            StoreValue(pathTracker.CurrentName(), pathTracker.GetCurrentValue());
                            pathTracker.PopScope();
                        }
                    }
                    else if (l ||
                        (N.Q() != 0 &&
                        N.Q() != 1))
                    {
                         // With at most one scope open and key text present, E is stored under the
                         // key text, with "[z]" added for fY ends. For example, key text "x" and z
                         // 3 give "x[3]"; that store is skipped when MaxDepth is 3, since 3 < 3
                         // fails.
                         if (pathTracker.GetCount() < 2 && valueBuffer.K() > 0)
                        {
                            if (l)
                            {
                                z = N.u(N.M() - 1);
                                if(this.WithinDepth(z))
                                {
                                    this.StoreValue(valueBuffer.ToString() + "[" + z + "]", E);
                                }
                            } else {
                                StoreValue(valueBuffer.ToString(), E);
                            }
                        }
                        if (!pathTracker.IsTopEmpty())
                        {
                            // The pair is also added to every open scope, with the field names
                            // collected since the last end.
                            pathTracker.AddPairToAll(e, nameBuffer.ToString());
                        }
                    }
                } else {
                    // With no scope open, an fY end at the root length stores E under V plus the
                    // last index, subject to the same depth test.
                    if (l && V.K() == o.d().Length)
                    {
                        z = N.u(N.M() - 1);
                        if(this.WithinDepth(z))
                        {
                            this.StoreValue(this.V.ToString() + "[" + z + "]", E);
                        }
                    }
                }
                // Ends for which fY holds keep the key text; any other end pops one segment,
                // matching WriteStart's push.
                if(!l)
                {
                    PopValueSegment();
                }
                base.WriteEnd(e);
            }
            catch (System.Exception aa)
            {
                b = aa;
            }
            finally
            {
                // Runs on exceptions too, so names never carry into the next pair.
                nameBuffer.t(0);
            }
        }

        /// @exclude @hide @nodoc
        protected internal override void Emit(string e)
        {
            string path = O.y(V);
            // When akx is false and M is a non-fY value equal to the current path, E is copied
            // into f.
            if (!akx && !ErrorContext.fY(M) && M.Equals(path))
            {
                f = E;
            }
            // Values inside a scope are not written here; they reach output when WriteEnd stores a
            // scope's gathered value.
            if (o.X() && pathTracker.IsEmpty())
            {
                o.u(V.ToString(), E);
            }
        }
        
        /// @exclude @hide @nodoc
        protected internal virtual void StoreValue(string e, string l)
        {
            // Overridable; in this class every flattened pair goes to o.u.
            o.u(e, l);
        }

        /// @exclude @hide @nodoc
        private bool HasMaxDepth()
        {
            // True for any non-zero MaxDepth, including negative ones.
            bool e = (MaxDepth != 0);
            return e;
        }

        /// @exclude @hide @nodoc
        private bool WithinDepth(int e)
        {
            // Example: MaxDepth 2 admits indices 0 and 1 but not 2, -1 admits every index, and 0
            // admits no non-negative index.
            bool l = (MaxDepth < 0 || e < MaxDepth);
            return l;
        }

        /// @exclude @hide @nodoc
        private void PushValueSegment(string e)
        {
            // Records valueBuffer.K() before appending so PopValueSegment can hand that offset
            // back to t. valueOffsets has 64 entries, so a 65th nested push throws, and
            // WriteStart's catch stores the exception in b.
            valueTop++;
            valueOffsets[valueTop] = valueBuffer.K();
            valueBuffer.Append(e);
        }

        /// @exclude @hide @nodoc
        private void PopValueSegment()
        {
            // An empty stack, including after WriteStart's out-of-depth reset of valueTop to -1,
            // makes the pop a no-op.
            var e = (valueTop >= 0);
            if (!e)
            {
                return;
            }
            valueBuffer.t(valueOffsets[valueTop]);
            valueTop--;
        }
    }
}

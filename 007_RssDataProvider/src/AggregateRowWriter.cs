/*
 * Adds contextStack handling on top of IndexedRowWriter. When OnStartProperty reaches a path that
 * is a key of y, it hands that path to contextStack.D. Later raw values and end events feed the
 * same stack, and on a closing "]" or "}" the f() and G() read back from it are written with all.q
 * under the name y maps f() to. BeginColumns seeds pendingColumns with every key of y, and
 * EmitValue removes each key as its value is emitted, turning tracking off when none is left.
 * OnRawValue, OnStartProperty and OnEndProperty store exceptions in t and return at once while one
 * is stored.
 */
using System;

namespace RssDataProvider
{
    internal class AggregateRowWriter : IndexedRowWriter
    {
        /// <summary>
        /// When set, OnStartProperty keeps tracking even while all.u() is false.
        /// </summary>
        private bool forceTracking;

        private bool trackColumns = false;

        /// <summary>
        /// Keys of y not yet seen by EmitValue, or null once a context has been opened in
        /// OnStartProperty.
        /// </summary>
        private ClaimCollection pendingColumns;

        private ContextStack contextStack;

        private string lastValue;

        /// <summary>
        /// True only between the context handling in OnEndProperty and its finally block, so an
        /// EmitValue call made from base.OnEndProperty can see that j and lastValue were just
        /// passed to contextStack.E.
        /// </summary>
        internal bool keyPending = false;

        public override void BeginColumns(ClaimCollection j)
        {
            base.BeginColumns(j);
            ClaimEnumerator m;

            // When E is false, trackColumns is turned off and pendingColumns keeps whatever it
            // held before.
            if (E)
            {
                pendingColumns = new ClaimCollection(y.b());
                m = y.L();
                while (m.Cd())
                {
                    // Every key gets an empty placeholder value, because EmitValue only consults
                    // membership through ContainsKey and Remove.
                    pendingColumns.Q((string)m.CR(), "");
                }
                trackColumns = true;
                return;
            }
            trackColumns = false;
        }
        public override void OnRawValue(string j)
        {
            // The cast reads the t declared on JsonStreamState; FlattenedRowWriter.EmitValue uses
            // a t that is a bool, so a plain t here need not reach the stored exception.
            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            base.OnRawValue(j);
            try
            {
                // lastValue is kept only while contextStack.E() is false, and OnEndProperty hands
                // it to contextStack.E before its finally block clears it.
                if (!contextStack.E())
                {
                    lastValue = j;
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        public override void OnStartProperty(string j)
        {
            string text;

            string text2;
            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            base.OnStartProperty(j);
            // Without all.u() or forceTracking, the event reaches only the base handler.
            if (!(all.u() || forceTracking))
            {
                return;
            }
            // Skips the event when alv holds, the W path has exactly the length of all.o(), and
            // JsonStreamState.D is false for the last als entry.
            if (alv && W.s() == all.o().Length && !JsonStreamState.D(als, als.X() - 1))
            {
                return;
            }
            try
            {
                if (trackColumns)
                {
                    if ((l | alv))
                    {
                        // The formatted W path is tried first as a key of y. It goes to
                        // contextStack.D only when contextStack.E() holds or the current f() does
                        // not already start with it, so the same key is not handed over twice in a
                        // row.
                        text = ValueFormatter.f(W);
                        if (y.ContainsKey(text))
                        {
                            if (contextStack.E() || !contextStack.f().StartsWith(text))
                            {
                                contextStack.D(text);
                                // Nulling pendingColumns stops EmitValue from removing keys, since
                                // EmitValue tests for null first; trackColumns itself stays true.
                                pendingColumns = null;
                            }
                        }
                        else if ((contextStack.E() && (l || JsonStreamState.D(als, als.X() - 1)) && y.ContainsKey(text + "/" + JsonStreamState.x)))
                        {
                            // Fallback for a W path that is not a key itself: when
                            // contextStack.E() holds and either l or D for the last als entry is
                            // true, the key of y formed by adding "/" and JsonStreamState.x is
                            // used instead.
                            text += "/" + JsonStreamState.x;
                            contextStack.D(text);
                            pendingColumns = null;
                        }
                        // When some key of y is bracketed, the formatted currentPath, which
                        // carries index segments, is tried as well, this time with an exact Equals
                        // test on f().
                        if (base.hasBracketKey)
                        {
                            text2 = ValueFormatter.f(currentPath);
                            if (y.ContainsKey(text2) && (contextStack.E() || !contextStack.f().Equals(text2)))
                            {
                                contextStack.D(text2);
                                pendingColumns = null;
                            }
                        }
                    }
                    // While contextStack.E() is false, every start event passes the als entry two
                    // from the end to N when alv holds, or to i when l holds.
                    if (!contextStack.E())
                    {
                        if (alv)
                        {
                            contextStack.N(als.i(als.X() - 2));
                        }
                        else if (l)
                        {
                            contextStack.i(als.i(als.X() - 2));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        public override void OnEndProperty(string j)
        {
            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            try
            {
                try
                {
                    // Only "]", "}", an empty j, or an als.t() other than 0 and 1 touches
                    // contextStack; every event still falls through to the base call.
                    if (!contextStack.E())
                    {
                        if ((j.Equals("]")))
                        {
                            contextStack.i();
                            if ((contextStack.j()))
                            {
                                // f() is both the column key and the lookup into y for the column
                                // name, G() is the value, and N() is called once the column is
                                // written.
                                all.q(contextStack.f(), (string)y.T(contextStack.f()), contextStack.G());
                                contextStack.N();
                                h = false;
                            }
                        }
                        else if ((j.Equals("}")))
                        {
                            contextStack.D();
                            if ((contextStack.j()))
                            {
                                all.q(contextStack.f(), (string)y.T(contextStack.f()), contextStack.G());
                                contextStack.N();
                            }
                        }
                        else if (JsonText.IsNullOrEmpty(j) || (als.t() != 0 && als.t() != 1))
                        {
                            // Hands the name and the last raw value to contextStack.E unless j()
                            // already holds, and raises keyPending for the base call below.
                            if ((!contextStack.j()))
                            {
                                contextStack.E(j, lastValue);
                                keyPending = true;
                            }
                        }
                    }
                    // The base handler runs after the context work, so any EmitValue it reaches
                    // sees keyPending and the updated stack.
                    base.OnEndProperty(j);
                }
                catch (Exception ex)
                {
                    ((JsonStreamState)this).t = ex;
                }
            }
            finally
            {
                // Cleared even after a stored exception, so a later event never reuses this
                // event's raw value or flag.
                lastValue = null;
                keyPending = false;
            }
        }
        protected internal override void EmitValue(string j)
        {
            int num;
            string text;

            string text2;
            string key;
            // An empty value with keyPending set is written under the formatted currentPath plus
            // the index from als.H, for example items and 2 give items[2], and only when y maps
            // that key; base.EmitValue is skipped in this branch.
            if ((keyPending && JsonText.IsNullOrEmpty(j)))
            {
                if (endsWithBracket)
                {
                    num = als.X() - 1;
                    text = ValueFormatter.f(currentPath) + "[" + als.H(num) + "]";
                    if (y.ContainsKey(text))
                    {
                        all.q(text, (string)y.T(text), alm);
                    }
                }
            }
            else
            {
                // Removes both the W and currentPath forms of the emitted path from
                // pendingColumns. When the last key goes, tracking stays off until BeginColumns
                // runs again, so OnStartProperty stops opening contexts.
                if ((trackColumns && pendingColumns != null && pendingColumns.b() > 0))
                {
                    text2 = ValueFormatter.f(W);
                    if (pendingColumns.ContainsKey(text2))
                    {
                        pendingColumns.Remove(text2);
                    }
                    if (base.hasBracketKey)
                    {
                        key = ValueFormatter.f(currentPath);
                        if (pendingColumns.ContainsKey(key))
                        {
                            pendingColumns.Remove(key);
                        }
                    }
                    if (pendingColumns.b() == 0)
                    {
                        pendingColumns = null;
                        trackColumns = false;
                    }
                }
                base.EmitValue(j);
            }
        }
    }
}

/*
 * Streams JSON values straight out as key/value pairs with no element map, so ScanKeys always
 * throws. While KeyStack.e() is true and aio.p() holds, OnValue emits each value under its full O
 * path. Once a value starts below the row path, KeyStack collects it and ElementPath gathers its
 * property names. OnEndValue emits the result through EmitValue when a closing ] or } makes
 * KeyStack.r() true. OutputPath and pushMarks hold the nested path, and MaxDepth limits which
 * array indexes are kept.
 */
using System;
namespace GoogleCalendarProvider
{
    internal class JsonStreamFlattener : bm
    {
        protected internal int MaxDepth;
        protected internal bool TreatAsObject;
        protected internal bn KeyStack;
        protected internal TextBuffer ElementPath;
        protected internal TextBuffer OutputPath;
        private int[] pushMarks;
        private int stackPosition; // current stack position
        
        public override KeyedRows<string, string> GetElementMap()
        {
            KeyedRows<string, string> map =  aio.r();
            return map;
        }

        public override void ScanKeys(ObjectDictionary map)
        {
            throw new KeywordException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
        }

        public override void OnPropertyName(string name)
        {
            base.OnPropertyName(name);

            try
            {
                // Names are appended without separators and cleared after every value by
                // OnEndValue.
                if (!KeyStack.e()) ElementPath.Eh(name);
            }
            catch (System.Exception exc)
            {
                aig = exc;
            }
        }


        public override void OnStartValue(string txt)
        {
            int i;

            if (aig != null) return;

            base.OnStartValue(txt);

            if (!aio.p()) return;

            // When i is set, a C start exactly at the row path is skipped.
            if (this.i && C && aio.p() && O.J() == aio.w().Length) return;
            try
            {
                if (KeyStack.e())
                {
                    if (aiv && !TreatAsObject)
                    {
                        // Only a start deeper than the row path opens a KeyStack entry, keyed by
                        // the full O path.
                        if (O.J() > aio.w().Length) KeyStack.v(O.ToString());
                    }
                    else if (C)
                    {
                        if (O.J() > aio.w().Length)
                        {
                            KeyStack.v(O.ToString());
                            if (HasDepthLimit())
                            {
                                // With a depth limit, the first segment is the full O path and
                                // later ones are / plus the parent name from ait.
                                if (this.OutputPath.J() > 0) Push("/" + ait.n(ait.u() - 2));
                                else Push(O.ToString());
                            }
                        }
                    }
                }
                else
                {
                    if (this.OutputPath.J() > 0)
                    {
                        if (C || aiv)
                        {
                            i = ait.u() - 2;
                            while (bA.D(ait, i)) i--; // descend thru arrays down to object
                            if (WithinDepth(ait.x(i)))
                            {
                                if (ait.n(i).Equals("[")) Push("[" + ait.x(i) + "]");
                                else Push("");

                                if (KeyStack.B() < 2) // less than 2 columns
                                {
                                    if (aiv && !TreatAsObject)
                                    {
                                        KeyStack.v(this.OutputPath.ToString());
                                    }
                                    else if (C && HasDepthLimit())
                                    {
                                        KeyStack.v(this.OutputPath.ToString());
                                    }
                                }
                            }
                            else
                            {
                                // A value past MaxDepth drops the whole output path and its marks,
                                // so later pushes start from empty.
                                stackPosition = -1;
                                this.OutputPath.D(0); // set back to zero
                            }
                        }
                        else Push("/" + txt);
                    }
                }

                if (!KeyStack.e())
                {
                    // Each start inside an open entry passes the parent's name from ait to
                    // KeyStack.L when C is set, or to KeyStack.p when aiv is set.
                    if (C) KeyStack.L(ait.n(ait.u() - 2));
                    else if (aiv) KeyStack.p(ait.n(ait.u() - 2));
                }
            }
            catch (System.Exception exc)
            {
                aig = exc;
            }
        }


        public override void OnEndValue(string txt)
        {
            bool profile;
            int i;

            try
            {
                profile = ConnectionStringUtil.IsNullOrEmpty(txt);

                if (!KeyStack.e()) // object not completed?
                {
                    if (txt.Equals("]"))
                    {
                        KeyStack.o();
                        if (KeyStack.r())
                        {
                            EmitValue(KeyStack.L(), KeyStack.K());
                            KeyStack.w();   // switch to current
                            h = false;
                        }
                    }
                    else if (txt.Equals("}"))
                    {
                        KeyStack.c();
                        if (KeyStack.r())
                        {
                            EmitValue(KeyStack.L(), KeyStack.K());
                            KeyStack.w();   // switch to current
                        }
                    }
                    else if (profile || (ait.B() != 0 && ait.B() != 1))
                    {
                        // While KeyStack has fewer than two entries and OutputPath is non-empty,
                        // the value is emitted at once. Example: OutputPath /items at index 3 with
                        // MaxDepth -1 emits /items[3]. The value also goes to KeyStack.T with the
                        // gathered names unless KeyStack.r() is true.
                        if (KeyStack.B() < 2 && this.OutputPath.J() > 0)
                        {
                            if (profile)
                            {
                                i = ait.x(ait.u() - 1);
                                if (WithinDepth(i)) EmitValue(this.OutputPath.ToString() + "[" + i + "]", b);        // include "[" and number (if necessary)
                            }
                            else EmitValue(this.OutputPath.ToString(), b);
                        }
                        if (!KeyStack.r()) KeyStack.T(txt, ElementPath.ToString());
                    }
                }
                else if (profile &&
                         O.J() == aio.w().Length)
                {
                    i = ait.x(ait.u() - 1);
                    if (WithinDepth(i)) EmitValue(O.ToString() + "[" + i + "]", b);  // include "[" and number (if necessary)
                }

                if (!profile) Pop();

                base.OnEndValue(txt);
            }
            catch (System.Exception exc)
            {
                aig = exc;
            }
            finally
            {
                // ElementPath is cleared even when an exception was caught, so names never carry
                // over to the next value.
                ElementPath.D(0);
            }
        }


        protected internal override void OnValue(string txt)
        {
            string s;

            s = aiu.v(O);
            // When g is false and aim names this exact path, b is also copied into S.
            if (!base.g &&
                !ConnectionStringUtil.IsNullOrEmpty(aim) &&
                aim.Equals(s))
            {
                this.S = b;
            }

            // Values inside an open KeyStack entry are not emitted here; OnEndValue handles them.
            if (aio.p() &&
                KeyStack.e())
            {
                aio.a(O.ToString(), b);
            }
        }

        protected internal virtual void EmitValue(string key, string value)
        {
            // Every emit in OnEndValue goes through this virtual hook, so a subclass can redirect
            // them; OnValue calls aio.a directly.
            aio.a(key, value);
        }

        private bool HasDepthLimit()
        {
            // Only MaxDepth 0 makes this false, which keeps OnStartValue from pushing object paths
            // and their KeyStack entries.
            bool b = (this.MaxDepth != 0);
            return b;
        }

        private bool WithinDepth(int i)
        {
            // A negative MaxDepth keeps every index; otherwise only indexes below it pass.
            // Example: MaxDepth 2 keeps [0] and [1] and drops [2].
            bool b = (this.MaxDepth < 0 || i < this.MaxDepth);
            return b;
        }

        private void Push(string tag)
        {
            stackPosition++;
            // The length before the append is saved, and Pop cuts OutputPath back to it.
            pushMarks[stackPosition] = this.OutputPath.J();
            this.OutputPath.Eh(tag);
        }

        private void Pop()
        {
            if (stackPosition < 0) return;
            this.OutputPath.D(pushMarks[stackPosition]);
            stackPosition--;
        }
    }
}

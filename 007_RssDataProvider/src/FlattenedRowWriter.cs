/*
 * Writes JSON as flat columns named by path strings; BeginColumns always throws, so no column
 * mapping can be supplied. While events arrive, OnStartProperty feeds two structures: pathStack,
 * which receives the W path once the stream is deeper than all.o(), and rowBuffer, a path string
 * pushed and popped through bufferMarks. OnRawValue collects raw text in valueBuilder.
 * OnEndProperty writes columns through WriteColumn, passes the collected text to pathStack.E, pops
 * rowBuffer and resets valueBuilder. depthLimit decides whether rowBuffer is used at all and which
 * array indexes become columns.
 */
using System;

namespace RssDataProvider
{
    internal class FlattenedRowWriter : JsonStreamBase
    {
        /// <summary>
        /// Zero turns rowBuffer off through HasDepthLimit and makes WithinDepth reject every index
        /// that is not negative; a negative value accepts every index.
        /// </summary>
        protected internal int depthLimit;

        /// <summary>
        /// When false, an l event deeper than all.o() is handed to pathStack; when true, only alv
        /// events are.
        /// </summary>
        protected internal bool flattenArrays;

        protected internal ContextStack pathStack;

        protected internal JsonBuilder valueBuilder;

        protected internal JsonBuilder rowBuffer;

        /// <summary>
        /// Value of rowBuffer.s() saved before each PushBuffer, indexed by bufferDepth, so
        /// PopBuffer can hand back the matching mark.
        /// </summary>
        private int[] bufferMarks;

        /// <summary>
        /// Index of the newest mark; -1 after a reset, which makes PopBuffer return without
        /// touching rowBuffer.
        /// </summary>
        private int bufferDepth;
        public override ColumnMap<string, string> GetRowMap()
        {
            ColumnMap<string, string> result = all.T();
            return result;
        }
        public override void BeginColumns(ClaimCollection d)
        {
            // Always throws, whatever d holds.
            throw new FtpException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
        }
        public override void OnRawValue(string d)
        {
            // Unlike OnStartProperty, this handler does not check a stored exception. Text is
            // appended to valueBuilder only while pathStack.E() is false and keeps building until
            // OnEndProperty's finally block resets it.
            base.OnRawValue(d);
            try
            {
                if (!pathStack.E())
                {
                    valueBuilder.Be(d);
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        public override void OnStartProperty(string d)
        {
            int num;

            if (((JsonStreamState)this).t != null)
            {
                return;
            }
            base.OnStartProperty(d);
            if (!all.u())
            {
                return;
            }
            // Skips the event when R and alv hold and the W path has exactly the length of
            // all.o().
            if (R && alv && all.u() && W.s() == all.o().Length)
            {
                return;
            }
            try
            {
                // While pathStack.E() holds, only a W path longer than all.o() is handed to
                // pathStack: for l events unless flattenArrays is set, otherwise for alv events.
                if (pathStack.E())
                {
                    if ((base.l & !flattenArrays))
                    {
                        if ((W.s() > all.o().Length))
                        {
                            pathStack.D(W.ToString());
                        }
                    }
                    else if ((alv))
                    {
                        if ((W.s() > all.o().Length))
                        {
                            pathStack.D(W.ToString());
                            // With a depth limit, rowBuffer is seeded. It gets "/" plus the als
                            // entry two from the end when it already has content, and the whole W
                            // path when it is empty.
                            if ((HasDepthLimit()))
                            {
                                if ((rowBuffer.s() > 0))
                                {
                                    PushBuffer("/" + als.i(als.X() - 2));
                                }
                                else
                                {
                                    PushBuffer(W.ToString());
                                }
                            }
                        }
                    }
                }
                else if ((rowBuffer.s() > 0))
                {
                    if ((alv || base.l))
                    {
                        // Walks back from the second-to-last als entry past every entry for which
                        // D holds, so the index comes from the nearest entry that fails D.
                        num = als.X() - 2;
                        while (JsonStreamState.D(als, num))
                        {
                            num--;
                        }
                        // An index within depthLimit extends rowBuffer with "[n]" when that entry
                        // is "[", so n = 1 adds [1], and with an empty segment otherwise. The
                        // empty push still records a mark for the matching pop.
                        if (WithinDepth(als.H(num)))
                        {
                            if ((als.i(num).Equals("[")))
                            {
                                PushBuffer("[" + als.H(num) + "]");
                            }
                            else
                            {
                                PushBuffer("");
                            }
                            // While pathStack.s() is below 2, the buffered path is handed to
                            // pathStack under the same l and flattenArrays, or alv and
                            // depth-limit, tests as above.
                            if (pathStack.s() < 2)
                            {
                                if ((base.l & !flattenArrays))
                                {
                                    pathStack.D(rowBuffer.ToString());
                                }
                                else if ((alv & HasDepthLimit()))
                                {
                                    pathStack.D(rowBuffer.ToString());
                                }
                            }
                        }
                        else
                        {
                            // An index beyond depthLimit drops the whole buffer: bufferDepth
                            // returns to -1 and rowBuffer.w(0) runs, so pops do nothing until the
                            // next push.
                            bufferDepth = -1;
                            rowBuffer.w(0);
                        }
                    }
                    else
                    {
                        // A named start under a non-empty buffer pushes "/" and the name as one
                        // segment.
                        PushBuffer("/" + d);
                    }
                }
                // While pathStack.E() is false, the als entry two from the end goes to N for alv
                // events or to i for l events.
                if ((!pathStack.E()))
                {
                    if ((alv))
                    {
                        pathStack.N(als.i(als.X() - 2));
                    }
                    else if ((base.l))
                    {
                        pathStack.i(als.i(als.X() - 2));
                    }
                }
            }
            catch (Exception ex)
            {
                ((JsonStreamState)this).t = ex;
            }
        }
        public override void OnEndProperty(string d)
        {
            try
            {
                try
                {
                    // flag marks an end event with an empty name; such ends write indexed columns
                    // and skip PopBuffer below.
                    bool flag = JsonText.IsNullOrEmpty(d);
                    int num;

                    if (!pathStack.E())
                    {
                        if ((d.Equals("]")))
                        {
                            pathStack.i();
                            if ((pathStack.j()))
                            {
                                // When pathStack.j() holds after a closing marker, f() and G() are
                                // written as one column and N() is called.
                                WriteColumn(pathStack.f(), pathStack.G());
                                pathStack.N();
                                h = false;
                            }
                        }
                        else if ((d.Equals("}")))
                        {
                            pathStack.D();
                            if ((pathStack.j()))
                            {
                                WriteColumn(pathStack.f(), pathStack.G());
                                pathStack.N();
                            }
                        }
                        else
                        {
                            // For an empty name or an als.t() other than 0 and 1, and while
                            // pathStack.s() is below 2, the buffered path names the column with
                            // alm as its value. It is written as buffer[n] with n from als.H when
                            // flag is set and n is within depthLimit, and as the bare buffer
                            // otherwise.
                            if (flag || (als.t() != 0 && als.t() != 1))
                            {
                                if (pathStack.s() < 2 && rowBuffer.s() > 0)
                                {
                                    if ((flag))
                                    {
                                        num = als.H(als.X() - 1);
                                        if (WithinDepth(num))
                                        {
                                            WriteColumn(rowBuffer.ToString() + "[" + num + "]", alm);
                                        }
                                    }
                                    else
                                    {
                                        WriteColumn(rowBuffer.ToString(), alm);
                                    }
                                }
                                // The name and the raw text collected in valueBuilder then go to
                                // pathStack.E, unless j() already holds.
                                if ((!pathStack.j()))
                                {
                                    pathStack.E(d, valueBuilder.ToString());
                                }
                            }
                        }
                    }
                    else if ((flag && W.s() == all.o().Length))
                    {
                        // Outside any context, an empty-named end whose W path has the length of
                        // all.o() writes W[n]. With depthLimit 2, n = 0 and 1 are written and n =
                        // 2 is skipped.
                        num = als.H(als.X() - 1);
                        if (WithinDepth(num))
                        {
                            WriteColumn(W.ToString() + "[" + num + "]", alm);
                        }
                    }
                    // Only named ends pop rowBuffer; empty-named ends leave it as it is.
                    if (!flag)
                    {
                        PopBuffer();
                    }
                    base.OnEndProperty(d);
                }
                catch (Exception ex)
                {
                    ((JsonStreamState)this).t = ex;
                }
            }
            finally
            {
                // Reset after every end event, failing or not, so raw text never carries over into
                // the next property.
                valueBuilder.w(0);
            }
        }
        protected internal override void EmitValue(string d)
        {
            string text = ValueFormatter.f(W);
            if (!(t || JsonText.IsNullOrEmpty(I) || !I.Equals(text)))
            {
                alr = alm;
            }
            if ((all.u() && pathStack.E()))
            {
                all.u(W.ToString(), alm);
            }
        }
        /// <summary>
        /// Every column written from OnEndProperty passes through here, so an override sees them
        /// all; EmitValue calls all.u directly and bypasses it.
        /// </summary>
        protected internal virtual void WriteColumn(string d, string i)
        {
            all.u(d, i);
        }
        private bool HasDepthLimit()
        {
            return depthLimit != 0;
        }
        /// <summary>
        /// With depthLimit 3, the values 0, 1 and 2 pass and 3 fails; with depthLimit -1, every d
        /// passes.
        /// </summary>
        private bool WithinDepth(int d)
        {
            return depthLimit < 0 || d < depthLimit;
        }
        /// <summary>
        /// The mark is taken before the write, so PopBuffer hands rowBuffer.w the value
        /// rowBuffer.s() had before this push.
        /// </summary>
        private void PushBuffer(string d)
        {
            bufferDepth++;
            bufferMarks[bufferDepth] = rowBuffer.s();
            rowBuffer.Be(d);
        }
        private void PopBuffer()
        {
            // After a reset, extra pops return here without touching rowBuffer.
            if (bufferDepth < 0)
            {
                return;
            }
            rowBuffer.w(bufferMarks[bufferDepth]);
            bufferDepth--;
        }
    }
}

/*
 * Handles start-token, value and end-token calls from Tokenizer by writing entries through
 * Output.O, keyed by text built in PathBuffer or Q. PushSegment saves Q.X() in H at index akw
 * before it appends a segment, and PopSegment hands that saved value back to Q.V. Which keys are
 * produced depends on w.V(): one branch keys by PathBuffer, the other by Q with bracketed indices
 * bounded by DefaultCharset. Exceptions are caught into XmlStreamBase.S instead of being thrown,
 * and a stored error makes WriteStartToken return at once.
 */
using System;

namespace ODataProvider {
    internal partial class JsonStreamFlatten : JsonToXmlWriter {
        /// <summary>
        /// Returns the result of Output.T() without any further change here.
        /// </summary>
        public override StringDictionary<string, string> GetFlattenedMap() {
            StringDictionary<string, string> map = Output.T();
            return map;
        }

        /// <summary>
        /// Any call throws, so a caller that needs a name map must use one of the writer types that
        /// the message lists.
        /// </summary>
        public override void SetNameMap(NameValueStore map) {
            throw new CompileException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
        }

        /// <summary>
        /// The base class sees the value first. Only when w.V() is false is the value also appended
        /// to I; WriteEndToken later passes I's text to w.O and hands 0 to I.V in its finally
        /// block.
        /// </summary>
        public override void WriteValue(string value) {
            base.WriteValue(value);
            // A failure is stored in S rather than thrown, so the stream keeps running while
            // WriteStartToken skips every later start.
            try {
                if (!this.w.V()) {
                    this.I.vQ(value);
                }
            } catch (Exception ex) {
                ((XmlStreamBase)this).S = ex;
            }
        }

        /// <summary>
        /// Pushes path segments for new objects, arrays and plain tokens so that the matching end
        /// token can pop them. The segment chosen depends on w.V(), Q.X(), akv and the
        /// DefaultCharset limit.
        /// </summary>
        public override void WriteStartToken(string token) {
            // An error stored by an earlier call stops all further start handling, including the
            // base call.
            if (((XmlStreamBase)this).S != null) {
                return;
            }
            base.WriteStartToken(token);
            // While Output.V() is false, only the base class handles the token and no segment is
            // pushed.
            if (!Output.V()) {
                return;
            }
            // Skips an array start when HasContainerPaths holds and PathBuffer.X() equals
            // Output.G().Length, so no segment is pushed for it.
            if (HasContainerPaths && IsArrayStart && Output.V() && PathBuffer.X() == Output.G().Length) {
                return;
            }
            try {
                // In this branch, w.W receives the PathBuffer text only when PathBuffer.X()
                // exceeds Output.G().Length.
                if (this.w.V()) {
                    if (IsObjectStart && !akv) {
                        if (PathBuffer.X() > Output.G().Length) {
                            this.w.W(PathBuffer.ToString());
                        }
                    } else if (IsArrayStart) {
                        if (PathBuffer.X() > Output.G().Length) {
                            this.w.W(PathBuffer.ToString());
                            // When a DefaultCharset limit is set, an array start also pushes a
                            // segment. That segment is the token two places back prefixed with '/'
                            // when Q.X() is above zero, and otherwise the whole PathBuffer text.
                            if (HasLimit()) {
                                if (this.Q.X() > 0) {
                                    PushSegment("/" + Tokenizer.S(Tokenizer.q() - 2));
                                } else {
                                    PushSegment(PathBuffer.ToString());
                                }
                            }
                        }
                    }
                } else if (this.Q.X() > 0) {
                    if (IsArrayStart || IsObjectStart) {
                        // Walks index back from Tokenizer.q() - 2 while XmlStreamBase.m holds for
                        // it, then tests Tokenizer.q(index) against the limit.
                        int index = Tokenizer.q() - 2;
                        while (XmlStreamBase.m(Tokenizer, index)) {
                            index--;
                        }
                        if (IsWithinLimit(Tokenizer.q(index))) {
                            // A "[" token yields a bracketed segment, such as "[2]" when
                            // Tokenizer.q(index) is 2. Any other token pushes an empty segment,
                            // which still records a value in H for the later pop.
                            if (Tokenizer.S(index).Equals("[")) {
                                PushSegment("[" + Tokenizer.q(index) + "]");
                            } else {
                                PushSegment("");
                            }
                            // Only while w.T() is below 2 is the Q text sent to w.W: for objects
                            // unless akv is set, and for arrays only under a DefaultCharset limit.
                            if (this.w.T() < 2) {
                                if (IsObjectStart && !akv) {
                                    this.w.W(this.Q.ToString());
                                } else if (IsArrayStart && HasLimit()) {
                                    this.w.W(this.Q.ToString());
                                }
                            }
                        } else {
                            // An index past the limit sets akw to -1 and passes 0 to Q.V, so
                            // PopSegment does nothing until a segment is pushed again.
                            akw = -1;
                            this.Q.V(0);
                        }
                    } else {
                        // A token that starts neither an object nor an array adds a '/'-prefixed
                        // segment; for example, token "id" pushes "/id".
                        PushSegment("/" + token);
                    }
                }
                if (!this.w.V()) {
                    if (IsArrayStart) {
                        this.w.s(Tokenizer.S(Tokenizer.q() - 2));
                    } else if (IsObjectStart) {
                        this.w.Y(Tokenizer.S(Tokenizer.q() - 2));
                    }
                }
            } catch (Exception ex) {
                ((XmlStreamBase)this).S = ex;
            }
        }

        public override void WriteEndToken(string token) {
            try {
                bool isEmpty = StringHelper.GD(token);
                if (!this.w.V()) {
                    // For "]" and "}", w.N or w.P runs first. Only if w.d() then holds is w.c()
                    // written with w.F() and w.W() called; a "]" also clears PendingStart.
                    if (token.Equals("]")) {
                        this.w.N();
                        if (this.w.d()) {
                            WriteEntry(this.w.c(), this.w.F());
                            this.w.W();
                            PendingStart = false;
                        }
                    } else if (token.Equals("}")) {
                        this.w.P();
                        if (this.w.d()) {
                            WriteEntry(this.w.c(), this.w.F());
                            this.w.W();
                        }
                    } else if (isEmpty || !(Tokenizer.b() == 0 || Tokenizer.b() == 1)) {
                        if (this.w.T() < 2 && this.Q.X() > 0) {
                            if (isEmpty) {
                                // The key carries the last index in brackets. With Q text "/items"
                                // and Tokenizer.q(Tokenizer.q() - 1) equal to 4, the key is
                                // "/items[4]", and it is written only if 4 passes IsWithinLimit.
                                int index = Tokenizer.q(Tokenizer.q() - 1);
                                if (IsWithinLimit(index)) {
                                    WriteEntry(this.Q.ToString() + "[" + index + "]", CurrentValue);
                                }
                            } else {
                                WriteEntry(this.Q.ToString(), CurrentValue);
                            }
                        }
                        if (!this.w.d()) {
                            this.w.O(token, this.I.ToString());
                        }
                    }
                } else if (isEmpty && PathBuffer.X() == Output.G().Length) {
                    int index = Tokenizer.q(Tokenizer.q() - 1);
                    if (IsWithinLimit(index)) {
                        WriteEntry(PathBuffer.ToString() + "[" + index + "]", CurrentValue);
                    }
                }
                if (!isEmpty) {
                    PopSegment();
                }
                base.WriteEndToken(token);
            } catch (Exception ex) {
                ((XmlStreamBase)this).S = ex;
            } finally {
                // Runs whether or not the body threw, so I.V(0) is applied after every end token.
                this.I.V(0);
            }
        }

        /// <summary>
        /// PageValue takes CurrentValue when PageStarted is false and LastPath, which must fail
        /// StringHelper.GD, equals PathFormatter.r(PathBuffer).
        /// </summary>
        protected internal override void WriteElementValue(string value) {
            string path = PathFormatter.r(PathBuffer);
            if (!PageStarted && !StringHelper.GD(LastPath) && LastPath.Equals(path)) {
                PageValue = CurrentValue;
            }
            // The entry is written under the raw PathBuffer text, not under the PathFormatter.r
            // form used in the comparison above.
            if (Output.V() && this.w.V()) {
                Output.O(PathBuffer.ToString(), CurrentValue);
            }
        }

        /// <summary>
        /// All of WriteEndToken's Output.O writes pass through here, so one override can change
        /// them in one place. WriteElementValue calls Output.O directly and does not pass through
        /// here.
        /// </summary>
        protected internal virtual void WriteEntry(string key, string value) {
            Output.O(key, value);
        }

        /// <summary>
        /// HasLimit is false only for a DefaultCharset of 0; in that case IsWithinLimit still runs
        /// and rejects any index of 0 or more.
        /// </summary>
        private bool HasLimit() {
            return DefaultCharset != 0;
        }

        /// <summary>
        /// A negative DefaultCharset accepts every index; otherwise it is an exclusive bound. For
        /// example, 3 accepts 0, 1 and 2 and rejects 3.
        /// </summary>
        private bool IsWithinLimit(int index) {
            return DefaultCharset < 0 || index < DefaultCharset;
        }

        /// <summary>
        /// akw is incremented before use, so the first push after a reset to -1 stores its saved
        /// Q.X() in H[0].
        /// </summary>
        private void PushSegment(string segment) {
            akw++;
            H[akw] = this.Q.X();
            this.Q.vQ(segment);
        }

        /// <summary>
        /// The akw &gt;= 0 guard makes a pop with nothing pushed, including one after a reset, do
        /// nothing.
        /// </summary>
        private void PopSegment() {
            if (akw >= 0) {
                this.Q.V(H[akw]);
                akw--;
            }
        }
    }
}

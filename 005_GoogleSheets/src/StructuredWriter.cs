/*
 * Writes JSON text one token at a time and also drives a ParserEngine over input text, an input
 * stream or a file. Each Write method ends in Emit, which takes the current state from
 * ScopeTracker and rejects tokens that state forbids. Emit then adds commas, quoting, number
 * cleanup and optional indentation, and passes the text to the handler and to an output file, an
 * output stream or the in-memory buffer. Output opens at the first token in root state and closes
 * when the outermost value finishes; Reset is needed before the next document. Process feeds the
 * engine, and GetOptionValue reads or sets named options.
 */
using System;
using System.IO;
using System.Text;

namespace GoogleSheets
{
    internal sealed class StructuredWriter : LevelConstantsBase, IStructuredWriter
    {
        public StructuredWriter(object owner, object context) : base(context)
        {
            // owner is kept as handler only when it is a ContentHandler. Otherwise handler stays
            // null, and OnMessage and every Forward method do nothing.
            bool isHandler = owner is ContentHandler;
            if (isHandler)
            {
                this.handler = (ContentHandler)owner;
            }
            // The engine is given this writer and the dny object inherited from the base class.
            this.engine = new ParserEngine(this, dny);
            ((ApiClientBase)this).U.u("UTF-8");

            // Reset can throw an ComponentException during construction. It is ignored so that the
            // object can still be created.
            try
            {
                this.Reset();
            }
            catch (ComponentException)
            {
            }
        }

        public bool IsComplete()
        {
            bool complete = this.engine.B();
            return complete;
        }

        public void SetEngineOption(bool value)
        {
            this.engine.E(value);
        }

        /// <summary>
        /// The value is stored in inputText, which Process passes to engine.FY when neither an
        /// input stream nor an input path is set.
        /// </summary>
        public void SetOutputName(string value)
        {
            this.inputText = value;
        }

        /// <summary>
        /// The buffer holds output only when no output path and no output stream were in place at a
        /// document's first token. OpenOutput empties it at the start of each such document.
        /// </summary>
        public string GetBufferedText()
        {
            string text = outputBuffer.ToString();
            return text;
        }

        public void SetBufferedText(string value)
        {
            // Replaces the buffered text. The next document written to the buffer empties it
            // again.
            outputBuffer = new System.Text.StringBuilder();
            outputBuffer.Append(value);
        }

        public void SetInputPath(string value)
        {
            this.inputPath = value;
        }

        public void SetOutputPath(string value)
        {
            this.outputPath = value;
        }

        public void SetTrimOutput(bool value)
        {
            this.trimOutput = value;
        }

        public void SetIndentContent(bool value)
        {
            this.indentContent = value;
        }

        public ItemList GetParseResult()
        {
            ItemList result = this.engine.qa();
            return result;
        }

        public string GetCurrentText()
        {
            string text = this.engine.qS();
            return text;
        }

        public void RequireFeature(string value)
        {
            // Throws 702 when TextCodec.RV(value) is false and otherwise does nothing;
            // RequireEncoding does the same.
            bool supported = TextCodec.RV(value);
            if (!supported)
            {
                throw new ComponentException(702, "Not yet implemented.");
            }
        }

        public int GetParseState()
        {
            int state = this.engine.qn();
            return state;
        }

        public void SetQueryExpression(string value)
        {
            this.queryExpression = value;
        }

        public string GetLastString()
        {
            string text = this.engine.qr();
            return text;
        }

        public string GetNodeName()
        {
            string text = this.engine.ql();
            return text;
        }

        public void SetEngineText(string value)
        {
            this.engine.Fb(value);
        }

        public string GetEngineValue()
        {
            string text = this.engine.qm();
            return text;
        }

        public string GetErrorText()
        {
            string text = this.engine.qJ();
            return text;
        }

        public void RequireEncoding(string value)
        {
            bool supported = TextCodec.RV(value);
            if (!supported)
            {
                throw new ComponentException(702, "Not yet implemented.");
            }
        }

        public int GetEngineMode()
        {
            int mode = this.engine.I();
            return mode;
        }

        public void SetEngineMode(int value)
        {
            this.engine.s(value);
        }

        public void Reset()
        {
            // Closes any open output first. It then restores the query, input text, buffer, paths,
            // trim and indent flags and close flags, resets the engine through engine.q(), and
            // puts the scope tracker back in root state 0. That last step is what allows another
            // document after one has finished. prettyPrint and the two close-after-process options
            // are not changed.
            CloseOutput();
            this.queryExpression = "";
            this.inputText = "";
            outputBuffer = new System.Text.StringBuilder();
            this.inputPath = "";
            this.outputPath = "";
            this.trimOutput = false;
            this.indentContent = true;
            this.closeInput = false;
            this.closeOutput = false;
            this.engine.q();
            this.scopeTracker.Reset();
        }

        public void Process()
        {
            System.IO.TextReader reader;
            // Passes when engine.n() is 0 or IsComplete() is false; otherwise error 202 is thrown
            // before any input is read.
            bool check = this.engine.n() == 0 || !this.IsComplete();
            if (!check)
            {
                throw new ComponentException(202, "When InputFormat is not SINGLE(0), BuildDOM should be set to false.");
            }

            // Input comes from inputStream or inputPath when either is set; otherwise inputText
            // goes to engine.FY.
            check = this.inputStream == null && !(((ApiClientBase)this).A(this.inputPath) > 0);
            if (!check)
            {
                try
                {
                    this.engine.q();
                    // When A(inputPath) is positive, the path wins over any assigned inputStream.
                    // That stream is replaced by a new FileReadStream, which this method closes. A
                    // stream set by the caller is closed only when closeInputStreamAfterProcess is
                    // true.
                    check = ((ApiClientBase)this).A(this.inputPath) > 0;
                    if (check)
                    {
                        this.inputStream = new FileReadStream(this.inputPath);
                        this.closeInput = true;
                    }
                    else
                    {
                        this.closeInput = this.closeInputStreamAfterProcess;
                    }

                    reader = XmppHashUtil.n(this.inputStream, ((ApiClientBase)this).U.E());
                    // Input reaches the engine in chunks of up to 131072 characters through
                    // engine.B, the same call WriteChars makes.
                    char[] chunk = new char[131072];
                    int count;

                    while ((count = reader.Read(chunk, 0, chunk.Length)) > 0)
                    {
                        this.engine.B(chunk, 0, count);
                    }
                }
                catch (System.IO.IOException ex)
                {
                    // Only IOException becomes error 305 naming inputPath; other exceptions pass
                    // through as they are.
                    throw new ComponentException(305, "Can't read file \"" + this.inputPath + "\": " + ComponentException.GetMessage(ex));
                }
                finally
                {
                    // Runs whether reading succeeded or failed. An IOException from closing is
                    // ignored, and inputStream is set to null, so a closed stream is not used by a
                    // later Process.
                    check = this.closeInput && this.inputStream != null;
                    if (check)
                    {
                        try
                        {
                            this.inputStream.rZ();
                        }
                        catch (System.IO.IOException)
                        {
                        }

                        this.inputStream = null;
                    }
                }
            }
            else
            {
                this.engine.FY(this.inputText);
            }

            check = this.queryExpression.Length > 0;
            if (check)
            {
                check = this.engine.FF(this.queryExpression);
                if (check)
                {
                    this.engine.Fb(this.queryExpression);
                    throw new ComponentException(0, this.engine.qJ());
                }
            }
        }

        public void WriteChars(char[] buffer, int offset, int count)
        {
            // Passes a slice of characters straight to the engine, just as Process does for each
            // chunk it reads.
            this.engine.B(buffer, offset, count);
        }

        public void WriteStartObject()
        {
            // The Write methods map to Emit kinds: 0 is "{", 1 is "}", 2 is "[", 3 is "]" and 4 is
            // a property name. Kinds 5 to 9 are values chosen by WriteToken.
            Emit("{", 0);
        }

        public void WriteEndObject()
        {
            Emit("}", 1);
        }

        public void WriteStartArray()
        {
            Emit("[", 2);
        }

        public void WriteEndArray()
        {
            Emit("]", 3);
        }

        public void WritePropertyName(string name)
        {
            Emit(name, 4);
        }

        public void WriteToken(string value, int valueType)
        {
            // Maps valueType to an Emit kind: 2 to a quoted string (5), 3 to a number (6), 4 to a
            // bool (7) and 5 to null (8). Types 0, 1 and 6, and any value not listed, become kind
            // 9, which is written exactly as given.
            int kind = 9;
            switch (valueType)
            {
                case 0:
                    kind = 9;
                    break;
                case 1:
                    kind = 9;
                    break;
                case 2:
                    kind = 5;
                    break;
                case 3:
                    kind = 6;
                    break;
                case 4:
                    kind = 7;
                    // Bool text is lowercased and trimmed before Emit checks it, so " TRUE " is
                    // written as true.
                    value = value.ToLower().Trim();
                    break;
                case 5:
                    kind = 8;
                    break;
                case 6:
                    kind = 9;
                    break;
            }

            Emit(value, kind);
        }

        public void WritePropertyValue(string name, string value, int valueType)
        {
            // Name and value are two separate Emit calls. If the value is rejected, the name and
            // its colon have already been written and the scope is left waiting for a value.
            this.WritePropertyName(name);
            this.WriteToken(value, valueType);
        }

        public bool CheckQuery(string query)
        {
            bool result = this.engine.FF(query);
            return result;
        }

        public bool MatchesPattern(string pattern)
        {
            bool result = this.engine.FQ(pattern);
            return result;
        }

        public int GetTableInt(int index)
        {
            int value = this.engine.qd().C(index);
            return value;
        }

        public string GetTableString(int index)
        {
            string value = this.engine.qd().q(index);
            return value;
        }

        public int GetTableCount()
        {
            int count = this.engine.qd().d();
            return count;
        }

        /// <summary>
        /// Handles named options one at a time. For a matching name, when args.O() is true the
        /// current value is returned as a string; otherwise a value from args (args.L(), args.C()
        /// or args.q()) is stored and "" is returned. Names not handled here go to
        /// base.GetOptionValue.
        /// </summary>
        protected internal override string GetOptionValue(RequestArguments args)
        {
            string result;

            bool found = args.p("CacheContent");
            if (found)
            {
                found = args.O();
                if (found)
                {
                    result = System.Convert.ToString(this.engine.qP());
                    return result;
                }

                this.engine.O(args.L());
            }
            else
            {
                found = args.p("ReturnRawString");
                if (found)
                {
                    found = args.O();
                    if (found)
                    {
                        // ReturnRawString is the inverse of engine.u(): reading returns
                        // !engine.u(), and setting passes the negated argument to engine.v.
                        result = System.Convert.ToString(!this.engine.u());
                        return result;
                    }

                    this.engine.v(!args.L());
                }
                else
                {
                    found = args.p("IgnoreExtraChars");
                    if (found)
                    {
                        found = args.O();
                        if (found)
                        {
                            result = System.Convert.ToString(this.engine.h());
                            return result;
                        }

                        this.engine.C(args.L());
                    }
                    else
                    {
                        found = args.p("FireEventsOnBrackets");
                        if (found)
                        {
                            found = args.O();
                            if (found)
                            {
                                result = System.Convert.ToString(this.engine.O());
                                return result;
                            }

                            this.engine.p(args.L());
                        }
                        else
                        {
                            found = args.p("XPathZeroBased");
                            if (found)
                            {
                                found = args.O();
                                if (found)
                                {
                                    result = System.Convert.ToString(this.engine.z());
                                    return result;
                                }

                                this.engine.m(args.L());
                            }
                            else
                            {
                                found = args.p("TrackNameStackIndexes");
                                if (found)
                                {
                                    found = args.O();
                                    if (found)
                                    {
                                        result = System.Convert.ToString(this.engine.K());
                                        return result;
                                    }

                                    this.engine.h(args.L());
                                }
                                else
                                {
                                    found = args.p("FireEndElementBeforeStackUpdate");
                                    if (found)
                                    {
                                        found = args.O();
                                        if (found)
                                        {
                                            result = System.Convert.ToString(this.engine.qX());
                                            return result;
                                        }

                                        this.engine.n(args.L());
                                    }
                                    else
                                    {
                                        found = args.p("StringProcessingOptions");
                                        if (found)
                                        {
                                            found = args.O();
                                            if (found)
                                            {
                                                // StringProcessingOptions goes through GetEngineMode
                                                // and SetEngineMode instead of calling the engine
                                                // directly.
                                                result = System.Convert.ToString(this.GetEngineMode());
                                                return result;
                                            }

                                            this.SetEngineMode(args.C());
                                        }
                                        else
                                        {
                                            found = args.p("XpathNotation");
                                            if (found)
                                            {
                                                found = args.O();
                                                if (found)
                                                {
                                                    result = System.Convert.ToString(this.engine.y());
                                                    return result;
                                                }

                                                this.engine.g(args.C());
                                            }
                                            else
                                            {
                                                found = args.p("CloseInputStreamAfterProcess");
                                                if (found)
                                                {
                                                    found = args.O();
                                                    if (found)
                                                    {
                                                        // This flag is read by Process, and only when it
                                                        // uses a caller-supplied input stream rather than a
                                                        // path.
                                                        result = System.Convert.ToString(this.closeInputStreamAfterProcess);
                                                        return result;
                                                    }

                                                    this.closeInputStreamAfterProcess = args.L();
                                                }
                                                else
                                                {
                                                    found = args.p("CloseOutputStreamAfterProcess");
                                                    if (found)
                                                    {
                                                        found = args.O();
                                                        if (found)
                                                        {
                                                            // This flag is read by OpenOutput, and only when it
                                                            // uses a caller-supplied output stream rather than a
                                                            // path.
                                                            result = System.Convert.ToString(this.closeOutputStreamAfterProcess);
                                                            return result;
                                                        }

                                                        this.closeOutputStreamAfterProcess = args.L();
                                                    }
                                                    else
                                                    {
                                                        found = args.p("ShowXTextForComplexElement");
                                                        if (found)
                                                        {
                                                            found = args.O();
                                                            if (found)
                                                            {
                                                                result = System.Convert.ToString(this.engine.qq());
                                                                return result;
                                                            }

                                                            this.engine.I(args.L());
                                                        }
                                                        else
                                                        {
                                                            found = args.p("RecordStartDelimiter");
                                                            if (found)
                                                            {
                                                                found = args.O();
                                                                if (found)
                                                                {
                                                                    // The two delimiter options return and take their
                                                                    // strings unchanged.
                                                                    result = this.engine.m();
                                                                    return result;
                                                                }

                                                                this.engine.F(args.q());
                                                            }
                                                            else
                                                            {
                                                                found = args.p("RecordEndDelimiter");
                                                                if (found)
                                                                {
                                                                    found = args.O();
                                                                    if (found)
                                                                    {
                                                                        result = this.engine.d();
                                                                        return result;
                                                                    }

                                                                    this.engine.d(args.q());
                                                                }
                                                                else
                                                                {
                                                                    found = args.p("InputFormat");
                                                                    if (found)
                                                                    {
                                                                        found = args.O();
                                                                        if (found)
                                                                        {
                                                                            result = System.Convert.ToString(this.engine.n());
                                                                            return result;
                                                                        }

                                                                        this.engine.A(args.C());
                                                                    }
                                                                    else
                                                                    {
                                                                        found = args.p("PrettyPrint");
                                                                        if (found)
                                                                        {
                                                                            found = args.O();
                                                                            if (found)
                                                                            {
                                                                                // Emit reads prettyPrint on every token, so changing
                                                                                // it in the middle of a document mixes indented and
                                                                                // unindented output.
                                                                                result = System.Convert.ToString(this.prettyPrint);
                                                                                return result;
                                                                            }

                                                                            this.prettyPrint = args.L();
                                                                        }
                                                                        else
                                                                        {
                                                                            found = args.p("FireEventsForXML");
                                                                            if (found)
                                                                            {
                                                                                found = args.O();
                                                                                if (found)
                                                                                {
                                                                                    result = System.Convert.ToString(this.engine.qc());
                                                                                    return result;
                                                                                }

                                                                                // Setting FireEventsForXML passes the same argument
                                                                                // to engine.p, the call FireEventsOnBrackets also
                                                                                // makes, and to engine.FA. Reading it returns only
                                                                                // engine.qc().
                                                                                this.engine.p(args.L());
                                                                                this.engine.FA(args.L());
                                                                            }
                                                                            else
                                                                            {
                                                                                result = base.GetOptionValue(args);
                                                                                return result;
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Reached only after a value was set, because every read has already returned.
            result = "";
            return result;
        }

        public override void Dispose(bool disposing)
        {
            // Disposes the engine when there is one, then the base class.
            bool noEngine = this.engine == null;
            if (!noEngine)
            {
                this.engine.Dispose();
            }

            base.Dispose(disposing);
        }

        public override void OnMessage(int code, string message)
        {
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                // Messages are passed on only when a ContentHandler was given to the constructor.
                this.handler.H(code, message);
            }
        }

        public void ForwardValue(string text)
        {
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                this.handler.a(text);
            }
        }

        public void ForwardName(string text)
        {
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                this.handler.Y(text);
            }
        }

        public void ForwardStart(string text)
        {
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                this.handler.V(text);
            }
        }

        public void ForwardEnd(string text)
        {
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                this.handler.i(text);
            }
        }

        public void ForwardOutput(string text)
        {
            // WriteOutput calls this for every piece of output, commas included, before the text
            // goes to the stream or buffer.
            bool hasHandler = this.handler != null;
            if (hasHandler)
            {
                this.handler.N(text);
            }
        }

        /// <summary>
        /// Writes one token. For WriteStartObject, then WritePropertyValue("a","1",3) and
        /// ("b","2",3), then WriteEndObject: "{" pushes an object scope in state 1, and "a" is
        /// written as "a": and moves the scope to state 2. The value 1 sets state 1 again and the
        /// item count to 1. Before "b", the count of 1 causes a comma. "}" pops the last scope,
        /// which sets state 4 and closes the output, giving {"a":1,"b":2}.
        /// </summary>
        private void Emit(string text, int kind)
        {
            bool isValue = kind >= 5 && kind <= 9;
            // OpenOutput, the comma and the indentation use this state from before the token; the
            // checks after writing read the tracker again.
            int state = this.scopeTracker.GetState();

            this.ValidateAction(state, kind);

            bool needsComma;

            // Only a token arriving in root state 0 opens the output, so each document opens it
            // once.
            if (state == 0)
            {
                OpenOutput();
            }

            // A comma goes before a property name in an object that already has items, and before
            // a value, "{" or "[" in an array that already has items. The first entry and any "}"
            // or "]" get none.
            needsComma = state == 1 && kind == 4 && this.scopeTracker.GetItemCount() > 0 || state == 3 && (isValue || kind == 0 || kind == 2) && this.scopeTracker.GetItemCount() > 0;
            if (needsComma)
            {
                WriteOutput(",");
            }

            switch (kind)
            {
                case 0:
                    // A container opened inside another counts as one item of the parent before
                    // its own scope is pushed, so the parent's next item gets a comma.
                    if (this.scopeTracker.HasScope())
                    {
                        this.scopeTracker.IncrementItemCount();
                    }
                    this.scopeTracker.PushScope(0);
                    // A new object scope waits for a property name. A new array scope keeps the
                    // state 3 that ContainerScope gives it.
                    this.scopeTracker.SetState(1);
                    break;
                case 1:
                    // After the pop, depth and state refer to the parent, which the indentation
                    // and state updates below depend on.
                    this.scopeTracker.PopScope();
                    break;
                case 2:
                    if (this.scopeTracker.HasScope())
                    {
                        this.scopeTracker.IncrementItemCount();
                    }
                    this.scopeTracker.PushScope(1);
                    break;
                case 3:
                    this.scopeTracker.PopScope();
                    break;
                case 4:
                    // Names and strings are escaped using escapeNonAscii and wrapped in quotes; a
                    // name also gets its colon here.
                    text = "\"" + this.scopeTracker.EscapeString(text, escapeNonAscii) + "\":";
                    break;
                case 5:
                    text = "\"" + this.scopeTracker.EscapeString(text, escapeNonAscii) + "\"";
                    break;
                case 6:
                    text = this.scopeTracker.FormatNumber(text);
                    break;
                case 7:
                    // Any other text throws here, and a comma already written above for this token
                    // stays in the output.
                    if (!text.Equals("true") && !text.Equals("false"))
                    {
                        throw new ComponentException(10232, "Bool values must be either 'true' or 'false'.");
                    }
                    break;
                case 8:
                    // The given text is ignored and "null" is written.
                    text = "null";
                    break;
                case 9:
                    break;
            }

            // With pretty printing, each token not following a property name goes on a new line
            // with two spaces per nesting level. A value after a name gets one space instead. One
            // property in an object gives "{", then a line break and two spaces before "a":, then
            // " 1", then a line break before "}". A comma stays at the end of the previous line.
            if (prettyPrint)
            {
                if (state != 2)
                {
                    string indent = "";
                    int depth = this.scopeTracker.GetDepth();
                    if (kind == 0 || kind == 2)
                    {
                        // A new container's scope has already been pushed, so one level is taken
                        // off to place "{" or "[" at its parent's depth.
                        depth--;
                    }
                    for (int i = 0; i < depth; i++)
                    {
                        indent += "  ";
                    }
                    text = indent + text;
                }
                else
                {
                    text = " " + text;
                }

                // No line break goes before the first token of a document or after a property
                // name.
                if (state != 0 && state != 2)
                {
                    text = "\r\n" + text;
                }
            }

            WriteOutput(text);

            // A finished value or closed container at root marks the document done with state 4.
            // Inside a parent waiting on a property's value (state 2), it returns the parent to
            // state 1 for the next name.
            if (isValue || kind == 1 || kind == 3)
            {
                if (!this.scopeTracker.HasScope())
                {
                    this.scopeTracker.SetState(4);
                }
                else if (this.scopeTracker.GetState() == 2)
                {
                    this.scopeTracker.SetState(1);
                }
            }

            if (kind == 4)
            {
                this.scopeTracker.SetState(2);
            }

            // Values are counted here; containers were counted on their parent when they opened.
            if (this.scopeTracker.HasScope() && isValue)
            {
                this.scopeTracker.IncrementItemCount();
            }

            // The output closes as soon as the document is done. Any further token is rejected by
            // ValidateAction until Reset returns the tracker to state 0.
            if (this.scopeTracker.GetState() == 4)
            {
                CloseOutput();
            }
        }

        /// <summary>
        /// State 0 (root, nothing written yet) and state 2 (after a property name) accept any value
        /// and either opening bracket. State 1 (inside an object, waiting for a name) accepts only
        /// a name or "}". State 3 (inside an array) accepts values, opening brackets and "]". State
        /// 4 rejects everything, and any other state goes unchecked.
        /// </summary>
        private void ValidateAction(int state, int kind)
        {
            switch (state)
            {
                case 0:
                    {
                        bool allowed = kind != 1 && kind != 3 && kind != 4;
                        if (!allowed)
                        {
                            throw new ComponentException(10232, "Invalid Action: EndObject, EndArray and Property operations are not permitted in the current state.");
                        }
                    }
                    break;
                case 1:
                    {
                        bool allowed = kind == 4 || kind == 1;
                        if (!allowed)
                        {
                            throw new ComponentException(10232, "Invalid Action: Only properties may be written in the current state.");
                        }
                    }
                    break;
                case 2:
                    {
                        bool allowed = kind != 1 && kind != 3 && kind != 4;
                        if (!allowed)
                        {
                            throw new ComponentException(10232, "Invalid Action: EndObject, EndArray and Property operations are not allowed in the current state.");
                        }
                    }
                    break;
                case 3:
                    {
                        bool allowed = kind != 1 && kind != 4;
                        if (!allowed)
                        {
                            throw new ComponentException(10232, "Invalid Action: EndObject and Property operations are not allowed in the current state.");
                        }
                    }
                    break;
                case 4:
                    throw new ComponentException(10232, "Invalid Action: Data cannot be written in the current state.");
            }
        }

        private void OpenOutput()
        {
            // The buffer is used only when there is no output stream and A(outputPath) is not
            // positive. A path wins over an assigned stream and replaces it with a FileOutputSink,
            // which this class closes.
            bool useBuffer = this.outputStream == null && !(((ApiClientBase)this).A(this.outputPath) > 0);
            if (!useBuffer)
            {
                try
                {
                    bool hasPath = ((ApiClientBase)this).A(this.outputPath) > 0;
                    if (hasPath)
                    {
                        this.outputStream = new FileOutputSink(this.outputPath);
                        this.closeOutput = true;
                    }
                    else
                    {
                        // A caller's stream is closed at the end of the document only if
                        // closeOutputStreamAfterProcess is true at this moment.
                        this.closeOutput = this.closeOutputStreamAfterProcess;
                    }
                }
                catch (System.IO.IOException ex)
                {
                    throw new ComponentException(305, "Cannot write file \"" + this.outputPath + "\": " + ComponentException.GetMessage(ex));
                }
            }
            else
            {
                // Buffered output starts empty for each document, discarding the text of the
                // previous one.
                outputBuffer.Length = 0;
            }
        }

        private void WriteOutput(string text)
        {
            // The handler sees each piece before the write, so it still gets the text when the
            // stream write then fails with error 305.
            ForwardOutput(text);

            bool toStream = this.outputStream != null;
            if (toStream)
            {
                try
                {
                    this.outputStream.re(TextCodec.cm(text, ((ApiClientBase)this).U.g()));
                }
                catch (System.IO.IOException ex)
                {
                    throw new ComponentException(305, "Cannot write file \"" + this.outputPath + "\": " + ComponentException.GetMessage(ex));
                }
            }
            else
            {
                outputBuffer.Append(text);
            }
        }

        private void CloseOutput()
        {
            bool hasStream = this.outputStream != null;
            if (hasStream)
            {
                try
                {
                    // Gc runs whenever a stream is set, even when the stream is kept open
                    // afterwards; an IOException from it is ignored.
                    this.outputStream.Gc();
                }
                catch (System.IO.IOException)
                {
                }
            }

            // A stream opened from outputPath is closed here. A caller's stream is closed only
            // when closeOutput was set from closeOutputStreamAfterProcess. A stream left open
            // stays assigned, and the next document is written to it.
            hasStream = this.closeOutput && this.outputStream != null;
            if (hasStream)
            {
                try
                {
                    this.outputStream.rZ();
                }
                catch (System.IO.IOException)
                {
                }

                this.outputStream = null;
            }
        }

        private ParserEngine engine;
        private bool trimOutput;
        private ContentHandler handler;

        /// <summary>
        /// Text handed to the engine by Process when no input stream or path is set; it is filled
        /// by SetOutputName.
        /// </summary>
        private string inputText = "";
        private System.Text.StringBuilder outputBuffer = new System.Text.StringBuilder();

        private string inputPath = "";
        private string outputPath = "";
        /// <summary>
        /// Set when Process picks its input; decides whether the finally block closes the input
        /// stream.
        /// </summary>
        private bool closeInput = false;
        /// <summary>
        /// Set by OpenOutput; decides whether CloseOutput closes the output stream and drops it.
        /// </summary>
        private bool closeOutput = false;

        private IStream inputStream = null;
        private IStream outputStream = null;
        /// <summary>
        /// Both default to true, so caller-supplied streams are closed after use unless an option
        /// turns this off.
        /// </summary>
        private bool closeInputStreamAfterProcess = true;
        private bool closeOutputStreamAfterProcess = true;

        private bool prettyPrint = false;
        private string queryExpression = "";
        private bool indentContent = true;
        /// <summary>
        /// Passed to EscapeString for every name and string value written.
        /// </summary>
        private bool escapeNonAscii = true;

        /// <summary>
        /// Tracks the open containers and the writer state that Emit and ValidateAction rely on;
        /// Reset returns it to root state 0.
        /// </summary>
        private ScopeTracker scopeTracker = new ScopeTracker();
    }
}

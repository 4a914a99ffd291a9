/*
 * Reads delimited text one character at a time through a state machine. It reports each field to
 * sink.AddField and each record end to sink.EndRecord. Every Write method feeds Process, which
 * keeps its place in fields between calls, so input can arrive in chunks split anywhere. Finish
 * closes a half-read record, and Reset clears the state for new input. Fields can be quoted with
 * '"' and delimiters can be several characters long. Lines starting with '#' before the first
 * record are skipped as comments, and trimming removes whitespace around unquoted fields.
 */
using System;
namespace GoogleCalendarProvider
{
    internal class CsvParser : CharSink, ICsvParser
    {
        /// <summary>
        /// Parser state: 0 record start, 1 field start, 2 unquoted field, 3 after a closing quote,
        /// 4 inside a delimiter, 5 inside quotes, 6 quote seen inside quotes, 7 comment line, 8
        /// after the escape char.
        /// </summary>
        private int state;
        private bool keepWhitespace;
        private bool allowComments;
        private RecordSink sink;
        private TextBuffer buffer = new TextBuffer();
        /// <summary>
        /// Set to buffer.J() right after each non-whitespace char is appended in state 2. Trimming
        /// cuts the field there, so a field of only spaces becomes an empty string.
        /// </summary>
        private int trimmedLength;
        public readonly string Delimiter;
        private readonly char recordSeparator;
        private int delimiterPos;
        /// <summary>
        /// The char that ended the last record or comment line. State 0 checks it against the next
        /// char to spot \r\n and blank lines, and Reset leaves it unchanged.
        /// </summary>
        private char lastChar;
        private bool quoted;
        /// <summary>
        /// Set by FinishRecord and cleared only by Reset, so '#' starts a comment only before the
        /// first record ends.
        /// </summary>
        private bool recordSeen;
        private char quoteChar;
        /// <summary>
        /// The constructor sets '\0', which means a quote inside quotes is written doubled. Any
        /// other value makes the char after it literal through state 8.
        /// </summary>
        private char escapeChar;
        /// <summary>
        /// Passes '\0' as the separator, so either \r or \n ends a record.
        /// </summary>
        public CsvParser(RecordSink sink, string delimiter, bool trim) : this(sink, delimiter, trim, '\0')
        {
        }
        public CsvParser(RecordSink sink, string delimiter, bool trim, char separator)
        {
            // Process indexes Delimiter[0], so the delimiter kept here needs at least one char. A
            // comma is used when IsNullOrEmpty returns true.
            bool hasDelimiter = !ConnectionStringUtil.IsNullOrEmpty(delimiter);
            if (!hasDelimiter)
            {
                delimiter = ",";
            }
            this.Delimiter = delimiter;
            this.recordSeparator = separator;
            this.state = 0;
            this.keepWhitespace = false;
            this.sink = null;
            this.quoteChar = '"';
            this.escapeChar = '\0';
            this.sink = sink;
            // With trim, state 1 skips leading whitespace and EmitField cuts trailing whitespace
            // from unquoted fields. Quoted fields closed through EndField keep all their text.
            this.keepWhitespace = !trim;
            this.allowComments = true;
            this.Reset();
        }
        public bool HasEscape()
        {
            return this.escapeChar != '\0';
        }
        public void WriteText(string text)
        {
            int index = 0;
            while (index < text.Length)
            {
                this.Process(text[index]);
                index++;
            }
        }
        public void WriteBuffer(char[] chars)
        {
            this.WriteRange(chars, 0, chars.Length);
        }
        public void WriteRange(char[] chars, int offset, int count)
        {
            int index = 0;
            while (index < count)
            {
                this.Process(chars[offset + index]);
                index++;
            }
        }
        public void Reset()
        {
            this.state = 0;
            this.recordSeen = false;
            this.ClearField();
        }
        /// <summary>
        /// Feeds the record separator, or '\n' when there is none, to close a half-read record. If
        /// that char falls inside open quotes (state 5), as with input ending in "abc, the
        /// exception is thrown and Reset is skipped.
        /// </summary>
        public void Finish()
        {
            bool flag = this.state == 0;
            if (!flag)
            {
                flag = (this.recordSeparator == '\0');
                if (!flag)
                {
                    this.Process(this.recordSeparator);
                }
                else
                {
                    this.Process('\n');
                }
            }
            flag = (this.state != 5);
            if (!flag)
            {
                throw new System.Exception("The format for the csv file is not correct.");
            }
            this.Reset();
        }
        private void ClearField()
        {
            this.buffer.D(0);
            this.trimmedLength = 0;
            this.delimiterPos = 0;
            this.quoted = false;
        }
        /// <summary>
        /// wasQuoted takes precedence over keepSpaces, so text between quotes is emitted whole.
        /// </summary>
        private void EndField(bool wasQuoted, bool keepSpaces)
        {
            bool flag = !wasQuoted;
            if (!flag)
            {
                this.EmitField(false);
            }
            else
            {
                this.EmitField(!keepSpaces);
            }
        }
        /// <summary>
        /// An empty field is sent as "", not null. The field is cleared even when there is no sink.
        /// </summary>
        private void EmitField(bool trimEnd)
        {
            bool flag = this.sink == null;
            if (!flag)
            {
                string value = "";
                flag = !trimEnd;
                if (!flag)
                {
                    int length = System.Math.Min(this.trimmedLength, this.buffer.J());
                    flag = (length <= 0);
                    if (!flag)
                    {
                        value = StringHelper2.r(this.buffer, 0, length);
                    }
                }
                else
                {
                    value = this.buffer.ToString();
                }
                this.sink.AddField(value);
            }
            this.ClearField();
        }
        private void FinishRecord(char c)
        {
            this.recordSeen = true;
            bool flag = this.sink == null;
            if (!flag)
            {
                this.sink.EndRecord();
            }
            this.lastChar = c;
            this.state = 0;
        }
        private void Process(char c)
        {
            int current = this.state;
            switch (current)
            {
                case 0:
                    bool flag;
                    // A \n right after the \r that ended a record is dropped, so \r\n counts as
                    // one break. \r\r or \n\n ends a record with no fields. Any other pair, such
                    // as a break as the first char of a new parser, goes on to state 1 and gives
                    // one empty field.
                    flag = (this.lastChar != '\r' || c != '\n');
                    if (flag)
                    {
                        flag = (this.lastChar != '\r' || c != '\r');
                        if (!flag)
                        {
                            this.FinishRecord(c);
                        }
                        else
                        {
                            flag = (this.lastChar != '\n' || c != '\n');
                            if (!flag)
                            {
                                this.FinishRecord(c);
                            }
                            else
                            {
                                // A '#' at line start switches to state 7 only while recordSeen is
                                // false.
                                flag = (!this.allowComments || this.recordSeen || c != '#');
                                if (!flag)
                                {
                                    this.state = 7;
                                }
                                else
                                {
                                    this.state = 1;
                                    this.Process(c);
                                }
                            }
                        }
                    }
                    break;
                case 1:
                    // The delimiter is tested before record end and whitespace, so a tab delimiter
                    // still splits fields when trimming.
                    flag = (c != this.Delimiter[0]);
                    if (!flag)
                    {
                        this.state = 4;
                        this.delimiterPos = 1;
                    }
                    else
                    {
                        flag = !this.IsRecordEnd(c);
                        if (!flag)
                        {
                            this.EmitField(!this.keepWhitespace);
                            this.FinishRecord(c);
                        }
                        else
                        {
                            // When whitespace is kept, a space starts an unquoted field at once,
                            // so a quote after it is literal. When trimming, whitespace here is
                            // skipped and a following quote can still open the field.
                            flag = (!this.keepWhitespace || !this.IsWhitespace(c));
                            if (!flag)
                            {
                                this.quoted = false;
                                this.state = 2;
                                this.Process(c);
                            }
                            else
                            {
                                flag = this.IsWhitespace(c);
                                if (!flag)
                                {
                                    flag = (this.HasQuote() && c == this.quoteChar);
                                    if (!flag)
                                    {
                                        this.state = 2;
                                        this.Process(c);
                                    }
                                    else
                                    {
                                        this.quoted = true;
                                        this.state = 5;
                                    }
                                }
                            }
                        }
                    }
                    break;
                case 2:
                    flag = !this.IsRecordEnd(c);
                    if (!flag)
                    {
                        this.EmitField(!this.keepWhitespace);
                        this.FinishRecord(c);
                    }
                    else
                    {
                        flag = (c != this.Delimiter[0]);
                        if (!flag)
                        {
                            this.state = 4;
                            this.delimiterPos = 1;
                        }
                        else
                        {
                            this.buffer.Append(c);
                            // Trailing whitespace is added to the buffer but does not move
                            // trimmedLength.
                            flag = this.IsWhitespace(c);
                            if (!flag)
                            {
                                this.trimmedLength = this.buffer.J();
                            }
                        }
                    }
                    break;
                case 5:
                    flag = this.HasEscape();
                    if (!flag)
                    {
                        // Without an escape char, a quote goes to state 6, where a second quote
                        // becomes one literal quote; for example "a""b" gives a"b.
                        flag = (c != this.quoteChar);
                        if (!flag)
                        {
                            this.state = 6;
                        }
                        else
                        {
                            this.buffer.Append(c);
                        }
                    }
                    else
                    {
                        // With an escape char, a bare quote closes the field at once and doubled
                        // quotes are not used.
                        flag = (c != this.escapeChar);
                        if (!flag)
                        {
                            this.state = 8;
                        }
                        else
                        {
                            flag = (c != this.quoteChar);
                            if (!flag)
                            {
                                this.quoted = true;
                                this.state = 3;
                            }
                            else
                            {
                                this.buffer.Append(c);
                            }
                        }
                    }
                    break;
                case 6:
                    flag = (c != this.quoteChar);
                    if (!flag)
                    {
                        this.buffer.Append(c);
                        this.state = 5;
                    }
                    else
                    {
                        this.quoted = true;
                        this.state = 3;
                        this.Process(c);
                    }
                    break;
                case 8:
                    // An escape before a quote gives just the quote. Before any other char, both
                    // chars are kept.
                    flag = (c == this.quoteChar);
                    if (!flag)
                    {
                        this.buffer.Append(this.escapeChar);
                    }
                    this.buffer.Append(c);
                    this.state = 5;
                    break;
                case 3:
                    // After the closing quote, only the delimiter or a record end has an effect.
                    // Other chars are dropped, so "ab"cd gives ab.
                    flag = (c != this.Delimiter[0]);
                    if (!flag)
                    {
                        this.state = 4;
                        this.delimiterPos = 1;
                    }
                    else
                    {
                        flag = !this.IsRecordEnd(c);
                        if (!flag)
                        {
                            this.EndField(this.quoted, this.keepWhitespace);
                            this.FinishRecord(c);
                        }
                    }
                    break;
                case 4:
                    // Matches the rest of a multi-char delimiter; a one-char delimiter ends the
                    // field on the next char. On a mismatch the matched prefix goes back into the
                    // field text, so with delimiter || the input a|b is one field, a|b.
                    flag = (this.delimiterPos < this.Delimiter.Length);
                    if (!flag)
                    {
                        // The whole delimiter has matched, so the field is emitted and c is
                        // processed again as the first char of the next field. Input a, followed
                        // by Finish therefore gives a and an empty field.
                        this.EndField(this.quoted, this.keepWhitespace);
                        this.state = 1;
                        this.Process(c);
                    }
                    else
                    {
                        flag = (c != this.Delimiter[this.delimiterPos]);
                        if (!flag)
                        {
                            this.delimiterPos++;
                        }
                        else
                        {
                            this.buffer.Append(this.Delimiter.Substring(0, this.delimiterPos));
                            this.state = 2;
                            this.Process(c);
                        }
                    }
                    break;
                case 7:
                    flag = !this.IsRecordEnd(c);
                    if (!flag)
                    {
                        // Ending a comment does not call FinishRecord, so recordSeen stays false
                        // and later '#' lines are skipped too.
                        this.lastChar = c;
                        this.state = 0;
                    }
                    break;
            }
        }
        private bool HasQuote()
        {
            return this.quoteChar != '\0';
        }
        private bool IsRecordEnd(char c)
        {
            bool result;
            // A custom separator replaces both \r and \n here. When trimming, \r and \n are then
            // skipped as whitespace at the start of a field.
            bool flag = this.recordSeparator == '\0';
            if (!flag)
            {
                result = (c == this.recordSeparator);
            }
            else
            {
                result = (c == '\r' || c == '\n');
            }
            return result;
        }
        private bool IsWhitespace(char c)
        {
            return char.IsWhiteSpace(c);
        }
        public void WriteSpan(char[] chars, int offset, int count)
        {
            this.WriteRange(chars, offset, count);
        }
    }
}

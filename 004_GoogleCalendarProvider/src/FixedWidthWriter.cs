/*
 * Splits characters into fixed-width fields, one record per line, and passes them to sink. widths
 * gives each column's width, column is the column being filled and buffer holds its text. A field
 * is flushed when a char arrives and buffer.J() has reached widths[column], or when a line break
 * or Finish comes. A width of 0 gives a null field that takes no chars. Chars past the last column
 * are dropped.
 */
namespace GoogleCalendarProvider
{
    internal class FixedWidthWriter : CharSink
    {
        private RecordSink sink;
        private int[] widths;
        private int column;
        private TextBuffer buffer;
        private bool lineEnded;
        public void WriteBuffer(char[] chars)
        {
            this.WriteRange(chars, 0, chars.Length);
        }
        public void WriteRange(char[] chars, int offset, int count)
        {
            int index = offset;
            while (index < offset + count)
            {
                this.Process(chars[index]);
                index++;
            }
        }
        public void Reset()
        {
            this.buffer.D(0);
            this.column = 0;
            this.lineEnded = false;
        }
        /// <summary>
        /// Flushes any text still buffered and ends the last line when the input had no trailing
        /// break.
        /// </summary>
        public void Finish()
        {
            bool flag = this.buffer.J() <= 0;
            if (!flag)
            {
                this.FlushField();
            }
            flag = this.lineEnded;
            if (!flag)
            {
                this.EndLine();
            }
        }
        private void FlushField()
        {
            this.sink.AddField(this.widths[this.column] == 0 ? null : this.buffer.ToString());
            this.buffer.D(0);
            this.column++;
        }
        private void AddEmptyField()
        {
            this.sink.AddField(null);
            this.column++;
        }
        private void EndLine()
        {
            this.sink.EndRecord();
            this.column = 0;
            this.lineEnded = true;
        }
        private void Process(char c)
        {
            bool flag = (c != '\n' && c != '\r');
            if (!flag)
            {
                // lineEnded lets a run of \r and \n chars end at most one record, so \r\n and
                // blank lines add no records.
                flag = this.lineEnded;
                if (!flag)
                {
                    // Only the column being filled is flushed, so a line shorter than the widths
                    // gives a record with fewer fields.
                    flag = (this.column >= this.widths.Length);
                    if (!flag)
                    {
                        this.FlushField();
                    }
                    this.EndLine();
                }
            }
            else
            {
                flag = (this.column >= this.widths.Length);
                if (!flag)
                {
                    this.lineEnded = false;
                    flag = (this.widths[this.column] != 0);
                    if (!flag)
                    {
                        this.AddEmptyField();
                        flag = (this.column >= this.widths.Length);
                        if (!flag)
                        {
                            this.buffer.Append(c);
                        }
                    }
                    else
                    {
                        flag = (this.buffer.J() >= this.widths[this.column]);
                        if (!flag)
                        {
                            this.buffer.Append(c);
                        }
                        else
                        {
                            this.FlushField();
                            flag = (this.column >= this.widths.Length);
                            if (!flag)
                            {
                                this.buffer.Append(c);
                            }
                        }
                    }
                }
            }
        }
    }
}

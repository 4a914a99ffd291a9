/*
 * Gathers fields into rows and sends the rows to an HttpClientHelper in batches. The first record
 * is the header: columns.H is called with each header field and its index, and the result is set
 * on client.getTableRow() with case ignored. Later fields are changed according to mode before
 * they join row. EndRecord moves each finished row into pendingRows and calls FlushRows when
 * pendingRows.c() equals batchSize. Exceptions in EndRecord are stored in error instead of being
 * thrown.
 */
namespace GoogleCalendarProvider
{
    internal class BufferedRecordWriter : RecordSink
    {
        public static int ModeRaw = 0;
        public static int ModeQuote = 1;
        public static int ModeReplace = 2;
        private HttpClientHelper client;
        private System.Exception error;
        private RecordList<object> row;
        private RecordList<RecordList<object>> pendingRows;
        private ObjectDictionary columns;
        private string delimiter;
        private int mode;
        private int batchSize;
        private bool keepEmptyRows;
        private bool headerDone;
        private void FlushRows()
        {
            int index = 0;
            while (index < this.pendingRows.c())
            {
                var request = this.client.getTableRow();
                request.bG(this.pendingRows.S(index));
                this.client.next();
                index++;
            }
            this.pendingRows = new RecordList<RecordList<object>>();
        }
        public void AddField(string value)
        {
            // Header fields are stored unchanged whatever the mode, so column names are not quoted
            // or rewritten.
            bool flag = !this.headerDone;
            if (!flag)
            {
                flag = this.mode != ModeRaw;
                if (!flag)
                {
                    this.row.Add(value);
                }
                else
                {
                    flag = this.mode != ModeQuote;
                    if (!flag)
                    {
                        this.row.Add(ConnectionStringUtil.Og(ConnectionStringUtil.Ip(value, delimiter)));
                    }
                    else
                    {
                        // ModeReplace turns each delimiter into a comma, so with delimiter ";" the
                        // value a;b becomes a,b. A mode equal to none of the three constants adds
                        // nothing for the field.
                        flag = this.mode != ModeReplace;
                        if (!flag)
                        {
                            this.row.Add(value.Replace(this.delimiter, ","));
                        }
                    }
                }
            }
            else
            {
                this.row.Add(value);
            }
        }
        public void EndRecord()
        {
            try
            {
                bool flag = this.headerDone;
                if (!flag)
                {
                    this.columns = new ObjectDictionary();
                    int index = 0;
                    while (index < this.row.c())
                    {
                        this.columns.H(this.row.S(index), index);
                        index++;
                    }
                    this.client.getTableRow().setIgnoreCase(true);
                    this.client.getTableRow().setColumnMap(this.columns);
                    this.headerDone = true;
                }
                else
                {
                    // A data row is dropped when row.c() <= 0, unless keepEmptyRows is set.
                    flag = (this.row.c() <= 0 && !this.keepEmptyRows);
                    if (!flag)
                    {
                        this.pendingRows.Add(this.row);
                        flag = (this.pendingRows.c() != this.batchSize);
                        if (!flag)
                        {
                            this.FlushRows();
                        }
                    }
                }
                // A new list is needed for each record because pendingRows keeps a reference to
                // the old one; reusing it would make every pending row share the same fields.
                this.row = new RecordList<object>();
            }
            catch (System.Exception ex)
            {
                this.error = new KeywordException("CSVHandler", ConnectionStringUtil.On(ex));
            }
        }
    }
}

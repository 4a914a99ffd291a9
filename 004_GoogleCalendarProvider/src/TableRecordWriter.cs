/*
 * Turns each record of string fields into one row sent through an HttpClientHelper. EnsureColumns
 * builds the column map from the first record, which is used only as the header unless
 * generateNames is set; in that case the first record is also sent as data. Each data row sets
 * ignore-case and the column map on client.getTableRow(), passes values to bG, and calls
 * client.next().
 */
using System;
namespace GoogleCalendarProvider
{
    internal class TableRecordWriter : RecordSink
    {
        private string columnPrefix;
        private HttpClientHelper client;
        private ObjectDictionary columns;
        private CallbackList values;
        private bool addRowNumber;
        private bool generateNames;
        private int rowNumber;
        private ValueFormatter formatter;
        protected internal bool LowerCaseNames;
        public KeywordException LastError;
        public void AddField(string value)
        {
            this.values.Add(value);
        }
        public void EndRecord()
        {
            bool skip = this.EnsureColumns();
            if (!skip)
            {
                skip = !this.addRowNumber;
                if (!skip)
                {
                    // Row numbers start at 1 for the first data row and fill the extra rows@next
                    // column that EnsureColumns adds.
                    this.values.Add((this.rowNumber = this.rowNumber + 1).ToString());
                }
                try
                {
                    var request = this.client.getTableRow();
                    request.setIgnoreCase(true);
                    request.setColumnMap(this.columns);
                    request.bG(this.values);
                    this.client.next();
                }
                catch (KeywordException ex)
                {
                    this.LastError = ex;
                }
            }
            this.values = new CallbackList();
        }
        private bool EnsureColumns()
        {
            bool flag = this.columns == null;
            bool isHeader;
            if (!flag)
            {
                isHeader = false;
            }
            else
            {
                this.columns = new ObjectDictionary();
                int index = 0;
                foreach (object value in this.values)
                {
                    // Names are changed in this order: lower case, formatter.c, replacement by Col
                    // plus the index, then the prefix. For example, prefix p_ with LowerCaseNames
                    // turns Title into p_title; with generateNames, the third column becomes
                    // p_Col2.
                    string name = value.ToString();
                    flag = !this.LowerCaseNames;
                    if (!flag)
                    {
                        name = name.ToLower();
                    }
                    flag = this.formatter == null;
                    if (!flag)
                    {
                        name = this.formatter.c(name);
                    }
                    flag = !this.generateNames;
                    if (!flag)
                    {
                        name = "Col" + index;
                    }
                    flag = this.columnPrefix == null;
                    if (!flag)
                    {
                        name = this.columnPrefix + name;
                    }
                    this.columns.H(name, index++);
                }
                flag = !this.addRowNumber;
                if (!flag)
                {
                    this.columns.H("rows@next", index);
                }
                isHeader = !this.generateNames;
            }
            return isHeader;
        }
    }
}

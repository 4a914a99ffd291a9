/*
 * Runs an inner operation built by CreateHandler and re-emits its rows, with column metadata
 * written before them. Execute takes the table name from the parsed query or the TableName input,
 * gets the page size from conn.K("PageSize", 100) and runs the operation with itself as listener.
 * AddRecord buffers rows until rowCount reaches pageSize; after that, each new row flushes the
 * buffer and is then written directly. FlushPage writes the metadata once, inferred from the
 * buffered rows, then writes those rows and clears the buffer.
 */
using System;
using EvdeFen.Sql;

namespace GoogleSheets
{
    internal abstract class PagedQueryHandler : IApiMethod, IDescribed
    {
        private ExpressionList<Item> pendingRows;
        private int pageSize;
        private int rowCount;
        private IRequestContext context;
        private bool headerWritten;
        private string tableName;

        /// <summary>
        /// Supplies the operation that RunWithListener runs with this instance as listener.
        /// </summary>
        public abstract IApiMethod CreateHandler();

        public void Execute(IRequestContext a)
        {
            var q = (SqlParser)a.GetObject("query");
            var conn = (ConnectionHandle)a.GetObject("connection");

            this.tableName = q == null ? a.GetInput("TableName") : q.GetStatement().GetTableName();
            this.headerWritten = false;

            this.context = a;

            pendingRows = new ExpressionList<Item>();
            pageSize = conn.K("PageSize", 100);


            if (!ErrorContext.fY(a.GetInput("rows@next")))
            {
                // With rows@next present, rowCount starts above pageSize, so from the first record
                // on AddRecord takes the flush-and-write path and no final flush follows the run.
                rowCount = pageSize + 1;
                a.RunWithListener(this.CreateHandler(), a.GetInputItem(), this, null);
            }
            else
            {
                a.RunWithListener(this.CreateHandler(), a.GetInputItem(), this, null);
                // Writes whatever is still buffered after the run. Example with a page size of
                // 100: a run returning 30 rows is written here in full, metadata first.
                FlushPage();
            }
        }

        public string GetSourceName()
        {
            return null;
        }

        /// <summary>
        /// Stores the results to be later set.
        /// </summary>
        /// <param name="a"></param>
        public void AddRecord(Item a)
        {
            // Example with a page size of 100: rows 1 to 100 are buffered. Row 101 triggers
            // FlushPage, which writes the metadata inferred from those 100 rows and then the rows,
            // and row 101 itself is written after them. Later rows go straight out because
            // rowCount keeps growing and the buffer stays empty.
            if (rowCount >= pageSize)
            {
                FlushPage();
                WriteRow(a);
            }
            else
            {
                pendingRows.Add(a);
            }

            rowCount++;
        }

        private void WriteHeader()
        {
            // headerWritten is set even when nothing was written, so metadata is produced at most
            // once per Execute.
            if (!headerWritten)
            {
                var header = new ColumnTypeRegistry();
                {
                    // Every named entry of every buffered row feeds DetectColumnType, so the types
                    // reflect at most the first pageSize rows.
                    ItemEnumerator<Item> oL = pendingRows.CreateEnumerator();
                    try
                    {
                        while (oL.MoveNext())
                        {
                            var jd = oL.Current;
                            string[] object_array = jd.GetNames();
                            for (int object_idx = 0; object_idx < object_array.Length; object_idx++)
                            {
                                string object_item = object_array[object_idx];
                                {
                                    header.DetectColumnType(object_item, jd.GetEntry(object_item));
                                }
                            }
                        }
                    }

                    finally
                    {
                        if (oL != null)
                        {
                            ((System.IDisposable)oL).Dispose();
                        }
                    }
                }

                var count = 0;
                foreach (string k in header.GetColumnOrder())
                {
                    // rows@next is left out of the metadata, and ordinals count up from 0 over the
                    // columns that are kept.
                    if (!ErrorContext.EqualsIC(k, "rows@next"))
                    {
                        ConnectionHelpers.WriteColumnInfo(this.context, new EvdeFen.Sql.ColumnInfo(count++, this.tableName, this.tableName, k, k, ColumnFactory.X(header.GetTypeName(k)), header.GetLength(k)));
                    }
                }
            }

            this.headerWritten = true;
        }

        private void FlushPage()
        {
            this.WriteHeader();
            this.WritePendingRows();
        }

        private void WritePendingRows()
        {
            {
                ItemEnumerator<Item> oL = pendingRows.CreateEnumerator();
                try
                {
                    while (oL.MoveNext())
                    {
                        Item itr = oL.Current;
                        this.WriteRow(itr);
                    }
                }

                finally
                {
                    if (oL != null)
                    {
                        ((IDisposable)oL).Dispose();
                    }
                }
            }

            pendingRows.Clear();
        }

        private void WriteRow(Item a)
        {
            // One shared output item is reused for every row; it is marked indexed and given this
            // row's name map and values before the push.
            this.context.GetOutputItem().Remove(null);
            this.context.GetOutputItem().SetIndexed(true);
            this.context.GetOutputItem().SetNameMap(a.GetNameMap());
            this.context.GetOutputItem().SetValues(a.GetValues());
            this.context.PushOutput();
        }
    }
}

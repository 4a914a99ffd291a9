/*
 * Maps a row's column names to the "other:internalname" aliases of the table named by
 * "transform:tableName", looked up through the "connection" object. isWritten is set after the
 * first ProcessRow, so HasRows reports rows only until one row has been processed.
 */
using EvdeFen.Sql;

namespace GoogleSheets
{
    class TableInternalNameTransform : RowProcessor
    {
        public override void Initialize(IRequestContext a)
        {
            this.tableName = a.GetInput("transform:tableName");
            this.tableInfo = SqlApiHelpers.GetColumnSetForConnection((IDataConnection)(ConnectionHandle)a.GetObject("connection"), this.tableName);
        }

        public override void ProcessRow(Item a)
        {
            SqlApiHelpers.MapColumnAliases(a.GetNameMap(), this.tableInfo, "other:internalname");
            this.isWritten = true;
        }

        public override bool HasRows()
        {
            bool flag = !this.isWritten;
            return flag;
        }

        protected internal ColumnSet tableInfo;

        protected internal string tableName;

        protected internal bool isWritten = false;
    }
}

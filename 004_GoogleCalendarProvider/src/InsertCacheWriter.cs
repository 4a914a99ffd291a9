/*
 * Writes rows from a result set straight into a table with a parameterized INSERT, reusing the
 * base WriteRows loop. Execute holds the lock object from Session.T() while it prepares the
 * command and writes. It brackets the write with Session.hs and Session.hX on the table and
 * disposes the command afterwards.
 */
namespace GoogleCalendarProvider {
    using System.Data;
    using System.Data.Common;
    using System.Data.OleDb;
    using EvdeFen.Sql;

    internal sealed class InsertCacheWriter : RowCacheWriter {
        public InsertCacheWriter(SqlSession session, ILogger logger) : base(session, logger) {
        }

        public override WriteResult Execute(IResultSet results, SqlTable table, ColumnInfo[] targetColumns, WriteOptions options) {
            WriteResult result;
            DbCommand command = null;

            try {
                object syncRoot = Session.T();
                lock (syncRoot) {
                    DataTable dataTable;
                    command = CreateCommand2(table, results.GetMetadata(), out dataTable);
                    WriteOptions writeOptions = options.w();

                    // In the copy returned by options.w(), a negative i is raised to 0, unlike the
                    // temporary-table writer, which derives it from y.
                    if (writeOptions.i < 0)
                        writeOptions.i = 0;

                    try {
                        Session.hs(table);
                        result = WriteRows(command, dataTable, results, targetColumns, writeOptions);
                    } finally {
                        // hX runs in the finally block so it follows hs even when WriteRows
                        // throws.
                        Session.hX(table);
                    }
                }
            } finally {
                if (command != null)
                    command.Dispose();
            }

            // A null result from WriteRows becomes an empty WriteResult, so callers never receive
            // null.
            if (result == null)
                result = new WriteResult();

            return result;
        }

        protected internal override string BuildStatement(SqlTable table, ColumnInfo[] columns) {
            SqlCollection<SqlColumn> insertColumns = new SqlCollection<SqlColumn>();

            // Parameter names are 1-based and follow column order: three columns give @p1, @p2 and
            // @p3, each paired with that column's alias.
            for (int i = 0; i < columns.Length; i++)
                insertColumns.Add(new SqlGeneralColumn(columns[i].GetColumnAlias(), new SqlValueExpression(string.Concat("@p", (i + 1)))));

            SqlInsertStatement insert = new SqlInsertStatement(null);
            insert.SetTable(table);
            insert.SetColumns(insertColumns);
            return Session.hy(insert);
        }
    }
}

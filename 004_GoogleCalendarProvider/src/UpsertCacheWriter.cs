/*
 * Writes rows into a table through the shared WriteRows loop but replaces two base steps with
 * Session calls. The command comes from Session.Rl rather than from a built SQL statement. Each
 * row is added to the DataTable by Session.Rh. Execute follows the same lock, hs/hX bracketing and
 * disposal pattern as the plain insert writer.
 */
namespace GoogleCalendarProvider {
    using System.Data;
    using System.Data.Common;
    using System.Data.OleDb;
    using EvdeFen.Sql;

    internal sealed class UpsertCacheWriter : RowCacheWriter {
        public UpsertCacheWriter(SqlSession session, ILogger logger) : base(session, logger) {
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

                    // A negative i is clamped to 0, as in the insert writer, rather than derived
                    // from y.
                    if (writeOptions.i < 0)
                        writeOptions.i = 0;

                    try {
                        Session.hs(table);
                        result = WriteRows(command, dataTable, results, targetColumns, writeOptions);
                    } finally {
                        Session.hX(table);
                    }
                }
            } finally {
                if (command != null)
                    command.Dispose();
            }

            if (result == null)
                result = new WriteResult();

            return result;
        }

        /// <summary>
        /// Returns null; no SQL text is needed because the CreateCommand2 override below never
        /// calls this method.
        /// </summary>
        protected internal override string BuildStatement(SqlTable table, ColumnInfo[] columns) {
            return null;
        }

        protected internal override DbCommand CreateCommand2(SqlTable table, ColumnInfo[] columns, out DataTable dataTable) {
            if (Logger != null)
                Logger.Log(4, "", "Preparing upsert statement.");

            // Rl must assign the out DataTable, which Execute then passes on to WriteRows together
            // with the command.
            return Session.Rl(table, columns, out dataTable);
        }

        /// <summary>
        /// Row values reach the DataTable through Session.Rh rather than through the base class's
        /// row-adding logic.
        /// </summary>
        protected internal override void AddRowToTable(DataTable table, ColumnInfo[] columns, object[] values) {
            Session.Rh(table, columns, values);
        }
    }
}

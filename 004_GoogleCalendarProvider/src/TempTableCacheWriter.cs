/*
 * Loads rows into a target table in two stages. Rows are first inserted into a temporary table
 * named after the target, then moved into the target by Session.Ri. Creation, insertion and merge
 * all run under the lock from Session.T(). In the finally block, ColumnLookup.B is called on the
 * temporary table under the same lock whether or not the load succeeded. Load failures are logged
 * and rethrown, while a failure in that cleanup is only logged.
 */
namespace GoogleCalendarProvider {
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Data.OleDb;
    using EvdeFen.Sql;

    internal sealed class TempTableCacheWriter : RowCacheWriter {
        public TempTableCacheWriter(SqlSession session, ILogger logger) : base(session, logger) {
        }

        public override WriteResult Execute(IResultSet results, SqlTable table, ColumnInfo[] targetColumns, WriteOptions options) {
            WriteResult result = null;
            DbCommand command = null;
            SqlTable tempTable = null;

            try {
                if (Logger != null)
                    Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "Begin to transfer rows into the table {0}.", table.GetFullName('[', ']'));
                
                object syncRoot = Session.T();

                lock (syncRoot) {
                    string suffix = options.a;

                    // When options.a is rejected here the default suffix is used, so a target
                    // named Events becomes Events_evdefen_temporary_table in the target's catalog
                    // and schema.
                    if (ConnectionStringUtil.IsNullOrEmpty(suffix))
                        suffix = "evdefen_temporary_table";

                    tempTable = new SqlTable(table.GetCatalog(), table.GetSchema(), table.GetName() + "_" + suffix);
                    // The table returned by Session.RR replaces the requested one, and every later
                    // step, including cleanup, uses the returned table.
                    tempTable = Session.RR(table, tempTable, true);

                    if (Logger != null)
                        Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "The temporary table {0} was created. ", tempTable.GetFullName('[', ']'));

                    DataTable dataTable;
                    command = CreateCommand2(tempTable, results.GetMetadata(), out dataTable);
                    WriteOptions tempOptions = options.w();

                    // A negative i becomes y times 500; with y of 4 that gives 2000.
                    if (tempOptions.i < 0)
                        tempOptions.i = tempOptions.y * 500;

                    try {
                        Session.hs(tempTable);
                        result = WriteRows(command, dataTable, results, targetColumns, tempOptions);
                    } finally {
                        Session.hX(tempTable);
                    }

                    if (Logger != null)
                        Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "{0} row(s) is inserted into the temporary table {1}", (result == null ? "0" : string.Concat(result.bpl)), tempTable.GetFullName('[', ']'));

                    // The merge starts only after every row is written and hX has run for the
                    // temporary table; options.b decides whether it runs in a transaction.
                    MergeRows(tempTable, table, options.b);

                    if (Logger != null)
                        Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "Merge rows from table {0} to {1}", tempTable.GetFullName('[', ']'), table.GetFullName('[', ']'));
                }

                if (Logger != null)
                    Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "{0} row(s) is inserted/updated into the table {1}.", (result == null ? "0" : string.Concat(result.bpl)), table.GetFullName('[', ']'));
            } catch (Exception ex) {
                if (Logger != null)
                    Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "Unable to transfer rows. " + ConnectionStringUtil.On(ex));

                // The finally block below still runs cleanup on the temporary table before the
                // exception leaves.
                throw;
            } finally {
                // tempTable is set before RR is called, so cleanup is attempted even when RR or
                // the row write fails.
                if (tempTable != null) {
                    lock (Session.T()) {
                        try {
                            ColumnLookup.B(Session, tempTable);

                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "[Temporary Table Mode] ", "The temporary table {0} is deleted.", tempTable.GetFullName('[', ']'));
                        } catch (Exception ex) {
                            // A cleanup failure is logged at level aqn and swallowed so it cannot
                            // replace an exception already propagating from the try block.
                            if (Logger != null)
                                Logger.Log(SqlSession.aqn, "[Temporary Table Mode] ", "Unable to delete the temporary table: {0}. Error: {1}", tempTable.GetFullName('[', ']'), ConnectionStringUtil.On(ex));
                        }
                    }
                }

                if (command != null)
                    command.Dispose();
            }

            if (result == null)
                result = new WriteResult();

            WriteResult writeResult = result;
            return writeResult;
        }

        protected internal override string BuildStatement(SqlTable table, ColumnInfo[] columns) {
            SqlCollection<SqlColumn> insertColumns = new SqlCollection<SqlColumn>();

            for (int i = 0; i < columns.Length; i++)
                insertColumns.Add(new SqlGeneralColumn(columns[i].GetColumnAlias(), new SqlValueExpression(string.Concat("@p", (i + 1)))));

            SqlInsertStatement insert = new SqlInsertStatement(null);
            insert.SetTable(table);
            insert.SetColumns(insertColumns);

            return Session.hy(insert);
        }

        /// <summary>
        /// Moves rows from source into target through Session.Ri; with useTransaction true, the
        /// call is committed on success and rolled back on failure.
        /// </summary>
        private void MergeRows(SqlTable source, SqlTable target, bool useTransaction) {
            if (useTransaction)
                Session.BeginTransaction();

            try {
                Session.Ri(source, target);

                if (useTransaction)
                    Session.CommitTransaction();
            } catch (Exception) {
                if (useTransaction) {
                    try {
                        Session.RollbackTransaction();
                    } catch (Exception ex) {
                        // A rollback error is only logged, so the caller sees the merge exception
                        // rethrown below.
                        if (Logger != null)
                            Logger.Log(SqlSession.aqm, "", "Unable to rollback transaction. Error: " + ConnectionStringUtil.On(ex));
                    }
                }

                throw;
            }
        }
    }
}

/*
 * Inserts rows into a target table in two stages: rows are first written into a freshly created
 * staging table, then moved into the target, and the staging table is dropped. Execute builds the
 * staging name, creates the table through CreateStagingTable, and writes rows with the base
 * class's WriteRows using the INSERT from BuildStatement. It then calls MoveStagedRows, all under
 * the context's lock. MoveStagedRows either copies into an existing target or renames the staging
 * table onto the target name, optionally inside one transaction. Failures are logged and rethrown,
 * except failures to drop the staging table.
 */
using System;
using System.Data;
using EvdeFen.Sql;
using EvdeFen.Sql.Util;

namespace Twitter.Connector
{
    //INSERT TEMPORARY TABLE MODE
    internal sealed class TempTableInsertOperation : WriteOperationBase
    {
        public TempTableInsertOperation(ProviderContext connection, EvdeFen.Sql.ILogger logger) : base(connection, logger) { }

        public override OperationResult Execute(IResultSet resultSet, SqlTable table, ColumnInfo[] columns, OperationRequest request)
        {
            OperationResult obj = null;
            System.Data.Common.DbCommand dbCommand = null;
            try {
                // The suffix comes from the request; a null or empty one falls back to a fixed
                // default.
                string tempTable = request.StagingSuffix;
                if (StringHelper.IsNullOrEmpty(tempTable))
                    tempTable = "cdata_temporary_table";
                // Example: table "Tweets" with no suffix gives "Tweets_cdata_temporary_table", in
                // the target's catalog and schema.
                SqlTable temporaryTable = new SqlTable(table.GetCatalog(), table.GetSchema(), table.GetName() + "_" + tempTable);
                try {
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Begin to transfer rows into the table {0}.", table.GetFullName('[', ']'));
                    }

                    lock (Context.SyncRoot()) {
                        // The staging table is created from the result set metadata, so its
                        // columns mirror the incoming rows rather than the target table.
                        temporaryTable = CreateStagingTable(temporaryTable, resultSet.GetMetadata(), true);
                        // The INSERT targets the staging table, not the destination.
                        dbCommand = BuildCommand(temporaryTable, resultSet.GetMetadata(), out System.Data.DataTable dataTable);

                        OperationRequest options = request.Copy();
                        // The clamp applies to the copy; MoveStagedRows still receives the
                        // original request.
                        if (options.RowsPerTransaction < 0)
                            options.RowsPerTransaction = 0;
                        try {
                            Context.BeginTable(temporaryTable);
                            obj = WriteRows(dbCommand, dataTable, resultSet, columns, options);
                        } finally {
                            Context.EndTable(temporaryTable);
                        }

                        if (Logger != null) {
                            // This reports the number of rows written into staging, and reports 0
                            // when WriteRows returned null.
                            Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "{0} row(s) is inserted into the temporary table {1}",
                                obj == null ? "0" : obj.RowsWritten + "", temporaryTable.GetFullName('[', ']'));
                        }

                        MoveStagedRows(temporaryTable, table, resultSet.GetMetadata(), request);

                        if (Logger != null) {
                            // The target's row count is not queried; this repeats the number
                            // written into staging.
                            Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "{0} row(s) is inserted into the table {1}.",
                                obj == null ? "0" : obj.RowsWritten + "", table.GetFullName('[', ']'));
                        }
                        // Drop failures are only logged as warnings and do not fail the insert,
                        // because the rows have already been moved.
                        if (temporaryTable != null) {
                            try {
                                TableCommands.Drop(Context, temporaryTable);
                                if (Logger != null) {
                                    Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "The temporary table {0} is deleted.", temporaryTable.GetFullName('[', ']'));
                                }
                            } catch(System.Exception e2) {
                                if (Logger != null) {
                                    Logger.Log(ProviderContext.LogWarning, "[Insert Temporary Table Mode] ", "Unable to delete the temporary table: {0}. Error: {1}",
                                        temporaryTable.GetFullName('[', ']'), StringHelper.GetMessage(e2));
                                }
                            }
                        }
                    }
                } catch (System.Exception e) {
                    // The failure is logged at progress level and then rethrown unchanged.
                    if (Logger != null)
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Unable to transfer rows. " + StringHelper.GetMessage(e));
                    throw;
                }
            } finally {
                // The command is disposed whether or not any step threw.
                if (dbCommand != null)
                    dbCommand.Dispose();
            }
            if (obj == null)
                obj = new OperationResult();
            return obj;
        }

        protected internal override string BuildStatement(SqlTable sqlTable, ColumnInfo[] columns)
        {
            SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
            for(int i = 0; i < columns.Length; ++i) {
                sqlCollection.Add(new SqlGeneralColumn(columns[i].GetColumnAlias(), new SqlValueExpression("@p" + (i + 1))));
            }
            SqlInsertStatement sqlInsertStatement = new SqlInsertStatement(null);
            sqlInsertStatement.SetTable(sqlTable);
            sqlInsertStatement.SetColumns(sqlCollection);
            return Context.ToSql(sqlInsertStatement);
        }

        private SqlTable CreateStagingTable(SqlTable table, ColumnInfo[] columns, bool createAlways)
        {
            SqlTable result;
            // Any table already at the staging name is dropped first. A failure is only logged,
            // since no such table may exist.
            if (createAlways) {
                try {
                    TableCommands.Drop(Context, table);
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "The temporary table {0} was dropped.", table.GetFullName('[', ']'));
                    }
                } catch (System.Exception) {
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogWarning, "[Insert Temporary Table Mode] ", "Unable to drop the temporary table {0}.", table.GetFullName('[', ']'));
                    }
                }
            }
            // Creation failures are not caught here; they reach the catch in Execute.
            SchemaManager.CreateTable(table, columns);
            if (Logger != null) {
                Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "The temporary table {0} was created.", table.GetFullName('[', ']'));
            }
            // The same table object that was passed in is returned.
            result = table;
            return result;
        }

        private void MoveStagedRows(SqlTable sqlTable, SqlTable sqlTable2, ColumnInfo[] columnInfoArray, OperationRequest request)
        {
            // With SingleTransaction, the drop or clear, the schema change and the copy or rename
            // commit or roll back together.
            if (request.SingleTransaction) {
                Context.BeginTransaction();
            }
            ColumnInfo[] columns;
            try {
                // Any failure while reading the target's columns is treated as the target not
                // existing.
                columns = Context.GetColumns(sqlTable2.GetCatalog(), sqlTable2.GetSchema(), sqlTable2.GetName());
            } catch (System.Exception) {
                columns = null;
            }
            try {
                // A true flag means the target exists with at least one column and rows will be
                // copied into it. A false flag means the staging table will be renamed onto the
                // target name.
                bool flag = columns != null && columns.Length > 0;

                if (flag) {
                    // Dropping the target sets flag to false, so the staging table is renamed into
                    // its place below.
                    if(request.MayChange(1) && request.DropsFirst(1)) {
                        TableCommands.Drop(Context, sqlTable2);
                        flag = false;
                        if (Logger != null) {
                            Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Drop table {0}", sqlTable2.GetFullName('[', ']'));
                        }
                    } else {
                        // This is checked only when the drop branch was not taken. It deletes the
                        // existing rows but keeps the table, so flag stays true.
                        if(request.MayChange(2) && request.ClearsFirst(1)) {
                            TableCommands.DeleteRows(Context, sqlTable2);
                            if (Logger != null) {
                                Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Truncate table {0}", sqlTable2.GetFullName('[', ']'));
                            }
                        }
                    }
                }
                if (flag) {
                    if (request.MayChange(1)) {
                        // Schema changes to the target happen only when MayChange(1) holds;
                        // otherwise rows are copied into the target's existing columns.
                        SchemaManager.AddMissingColumns(sqlTable2, columnInfoArray, columns, request);
                    }
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Ensure the schema for the table {0}", sqlTable2.GetFullName('[', ']'));
                    }
                    TableCommands.CopyRows(Context, sqlTable, sqlTable2);
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Copy table rows from table {0} to {1}", sqlTable.GetFullName('[', ']'),
                            sqlTable2.GetFullName('[', ']'));
                    }
                } else {
                    // When the target was absent or just dropped, the staging table itself becomes
                    // the target, keeping the staging schema.
                    TableCommands.Rename(Context, sqlTable, sqlTable2);
                    if (Logger != null) {
                        Logger.Log(ProviderContext.LogProgress, "[Insert Temporary Table Mode] ", "Rename table {0} to {1}", sqlTable.GetFullName('[', ']'),
                            sqlTable2.GetFullName('[', ']'));
                    }
                }
                if (request.SingleTransaction) {
                    Context.CommitTransaction();
                }
            } catch (System.Exception) {
                if (request.SingleTransaction) {
                    // The transaction is rolled back and the exception is rethrown, so the catch
                    // in Execute logs the failure.
                    Context.RollbackTransaction();
                }
                throw;
            }
        }
    }
}

namespace GoogleCalendarProvider {
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Data.OleDb;
    using EvdeFen.Sql;

    /// <summary>
    /// Base for the cache writers: subclasses supply the statement and command, WriteRows does the
    /// per-row work.
    /// </summary>
    internal abstract class RowCacheWriter {
        protected bool BatchUpdates;
        protected internal SqlSession Session;
        protected internal ILogger Logger;
        protected internal WriteObserver Observer;
        protected internal KeyedRows<string, object> RowIndex;

        public abstract WriteResult Execute(IResultSet results, SqlTable table, ColumnInfo[] targetColumns, WriteOptions options);

        protected internal abstract string BuildStatement(SqlTable table, ColumnInfo[] columns);

        protected internal RowCacheWriter(SqlSession session, ILogger logger) {
            Session = session;
            Logger = logger;
            BatchUpdates = true;
        }

        public void SetObserver(WriteObserver observer) {
            Observer = observer;
        }

        public void SetBatchUpdates(bool batchUpdates) {
            BatchUpdates = batchUpdates;
        }

        /// <summary>
        /// Reads every row of results, converts and checks each value, skips duplicate keys, then
        /// inserts directly or through the adapter in batches. The table and adapter are always
        /// released on exit, and any failure is rethrown after rollback.
        /// </summary>
        protected internal WriteResult WriteRows(DbCommand command, DataTable table, IResultSet results, ColumnInfo[] targetColumns, WriteOptions options) {
            WriteResult result = new WriteResult();
            int batchSize = options.y;
            int transactionSize = options.i;
            // A transaction size smaller than the batch size is raised to the batch size, so a
            // commit never falls inside an unflushed batch; zero or negative means no periodic
            // commit.
            bool validTransactionSize = transactionSize > 0 ? (transactionSize >= batchSize) : true;

            if (!validTransactionSize)
                transactionSize = batchSize;

            ColumnInfo[] columns = results.GetMetadata();
            int timestampIndex = FindTimestampColumn(columns, options.E, options.o);
            // Size checks run only when option bit 2 is set, target columns are given and the
            // session reports support for them.
            bool checkSizes = (options.J(2) && targetColumns != null && targetColumns.Length > 0 && Session.B().hd());
            DbTransaction transaction = null;
            DbDataAdapter adapter = Session.ln();
            adapter.InsertCommand = command;
            Session.RE(adapter.InsertCommand, options.O);

            if (BatchUpdates)
                adapter.UpdateBatchSize = batchSize;

            object[] values = new object[columns.Length];
            int?[] targetIndexes = new int?[columns.Length];
            bool[] warned = null;
            // Rebuilt on every call, so GetRowIndex only reflects the most recent write.
            RowIndex = new KeyedRows<string, object>();
            int rowCount = 0;
            TextBuffer keyBuilder = null;

            // Duplicate-key detection is skipped entirely when the provider value RealDB is TRUE.
            if (!ConnectionStringUtil.EqualsIgnoreCase(ProviderSettings.GetProviderValue("RealDB"), "TRUE"))
                keyBuilder = new TextBuffer();

            try {
                while (results.Next()) {
                    rowCount++;

                    // Cancellation is polled on rows 1, 101, 201 and so on, not on every row.
                    if ((options.G != null && (rowCount - 1) % 100 == 0 && !ProgressTracker.c(options.G)))
                        throw new Exception("Operation interrupted.");

                    if (options.b) {  // Transaction
                        // The transaction is started lazily on the first row after each commit, so
                        // an empty result set never opens one.
                        if (transaction == null) {
                            transaction = StartTransaction();

                            if (adapter.InsertCommand != null)
                                adapter.InsertCommand.Transaction = transaction;

                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "", MessageFormatter.Format("Started transaction"));
                        }
                    } else {
                        // Without the transaction option the command is attached once to the
                        // session's current transaction.
                        if (adapter.InsertCommand.Transaction == null)
                            adapter.InsertCommand.Transaction = Session.M();
                    }

                    TextBuffer parameterLog = null;

                    for (int i = 0; i < columns.Length; i++) {
                        ColumnInfo column = columns[i];
                        object value = results.GetValue(i);

                        try {
                            value = ConvertValue(value, column, options);
                        } catch (Exception ex) {
                            if (Logger != null)
                                Logger.Log(SqlSession.aqm, "", MessageFormatter.Format("The value [{0}] for column [{1}] is not suitable for type: [{2}].", new object[]{ value != null ? string.Concat(value) : "<NULL>", column.GetColumnName(), column.GetDataTypeName()}));
                                
                            // A value that fails conversion is logged and written as NULL instead
                            // of failing the row.
                            value = DBNull.Value;
                        }

                        // Type 16 values that are not keys are compared by string length against
                        // the target column size; the target index is looked up once per column
                        // and cached.
                        if (checkSizes && value != null && value != DBNull.Value && column.GetDataType() == 16 && !column.GetIsKey()) {
                            if (!targetIndexes[i].HasValue)
                                targetIndexes[i] = new int?(ColumnLookup.B(targetColumns, column.GetColumnAlias(), options.o));

                            if (targetIndexes[i].Value > -1) {
                                ColumnInfo target = targetColumns[targetIndexes[i].Value];
                                string text = value.ToString();

                                if (text.Length > target.GetColumnSize()) {
                                    bool truncated;

                                    // With option bit 2 the text is cut to the column size;
                                    // otherwise it is kept and may raise below.
                                    if (options.e(2)) {
                                        value = StringHelper2.Substring(text, 0, target.GetColumnSize());
                                        truncated = true;
                                    } else
                                        truncated = false;

                                    if (Logger != null) {
                                        // Each column warns at most once per call, however many
                                        // rows are oversized.
                                        if (warned == null)
                                            warned = new bool[columns.Length];

                                        if (!warned[i]) {
                                            warned[i] = true;
                                            Logger.Log(SqlSession.aqn, "", string.Concat("Warning: The size of data for the column '", target.GetColumnName(), "' with size '", text.Length, "' is too large and ", (!truncated ? "may be" : "is"), " truncated to '", target.GetColumnSize(), "'."));
                                        }
                                    }

                                    // With option bit 1 an oversize value that was not truncated
                                    // aborts the whole write.
                                    if (!truncated && options.Y(1))
                                        throw new Exception(string.Concat("Warning: The size of data for the column '", target.GetColumnName(), "' with size '", text.Length, "' is too large."));
                                }
                            }
                        } else if (value != null && value != DBNull.Value && column.GetDataType() == 1 && !column.GetIsKey()) {
                            if (!targetIndexes[i].HasValue)
                                targetIndexes[i] = new int?(ColumnLookup.B(targetColumns, column.GetColumnAlias(), options.o));

                            if (targetIndexes[i].Value > -1 && value is byte[]) {
                                ColumnInfo target = targetColumns[targetIndexes[i].Value];
                                byte[] bytes = (byte[])value;

                                if (bytes.Length > target.GetColumnSize()) {
                                    if (Logger != null) {
                                        if (warned == null)
                                            warned = new bool[columns.Length];

                                        if (!warned[i]) {
                                            warned[i] = true;
                                            Logger.Log(SqlSession.aqn, "", string.Concat("Warning: The size of data for the column '", target.GetColumnName(), "' with size '", bytes.Length, "' is too large and may be truncated to '", target.GetColumnSize(), "'."));
                                        }
                                    }

                                    if (options.Y(1))
                                        throw new Exception(string.Concat("Warning: The size of data for the column '", target.GetColumnName(), "' with size '", bytes.Length, "' is too large."));
                                }
                            }
                        }

                        // Key values are joined with a NUL separator, so values "a","bc" and
                        // "ab","c" give different keys.
                        if (column.GetIsKey() && keyBuilder != null && value != null && value != DBNull.Value)
                            keyBuilder.Append(value.ToString()).Append('\0');

                        if (Logger != null) {
                            if (parameterLog == null)
                                parameterLog = new TextBuffer();
                            else
                                parameterLog.Append(", ");

                            parameterLog.Append(MessageFormatter.Format("[Parameter Column:{0}, DataType:{1}, Value:{2}]", new object[] {column.GetColumnAlias(), column.GetDataType(), value != null ? value : "<NULL>"}));
                        }

                        values[i] = value;
                    }

                    if (timestampIndex > -1) {
                        object stamp = null;

                        try {
                            stamp = results.GetValue(timestampIndex);
                        } catch (Exception ex) {
                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "", ConnectionStringUtil.On(ex));
                        }

                        // Only TimeStamp and DateTime values count; anything else leaves the
                        // running maximum unchanged after a log line.
                        TimeStamp timeStamp = stamp is TimeStamp ? (TimeStamp)stamp : (stamp is DateTime ? new TimeStamp((DateTime)stamp) : null);

                        if (timeStamp == null) {
                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "", "Can not collect the max time value from the invalid time check column.");
                        }

                        // Keeps the largest timestamp seen; the first row seeds it even when that
                        // row's value is null.
                        if (result.w == null)
                            result.w = timeStamp;
                        else if (timeStamp != null && timeStamp.sA(result.w) > 0)
                            result.w = timeStamp;
                    }

                    // The buffer is reset after reading so the next row starts an empty key.
                    if (keyBuilder != null && keyBuilder.J() > 0) {
                        string key = keyBuilder.ToString();
                        keyBuilder.D(0);

                        // A repeated key is not written and does not count toward batch or
                        // transaction sizes; the row count is stepped back.
                        if (RowIndex.ContainsKey(key)) {
                            rowCount--;
                            // The stored copy is cloned because values is reused for every row.
                            RowIndex.Put(key, values.Clone());
                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "", "The current row with key = '" + key + "' is a duplicate.");

                            continue;
                        }

                        RowIndex.Put(key, null);
                    }

                    // Adapter mode buffers rows in the table and flushes per batch; otherwise each
                    // row is executed at once.
                    if (options.S)
                        AddRowToTable(table, columns, values);
                    else
                        result.Q(this.ExecuteBatch(command, columns, values));

                    if (options.G != null)
                        ProgressTracker.K(options.G, 1L);

                    if (Logger != null)
                        Logger.Log(SqlSession.aqo, "", MessageFormatter.Format("Prepared Parameters: {0}.", new object[]{parameterLog.ToString()}));

                    if (options.S) {
                        // With batchSize 50 the table is flushed after rows 50, 100 and so on; the
                        // remainder is flushed after the loop.
                        if (batchSize > 0 && rowCount % batchSize == 0)
                            result.Q(UpdateTable(adapter, table));
                    }

                    if (options.b) {
                        if (transactionSize > 0 && rowCount % transactionSize == 0) {
                            CommitTransaction(ref transaction);

                            if (Logger != null)
                                Logger.Log(SqlSession.aqo, "", MessageFormatter.Format("Ended transaction"));
                        }
                    }
                }

                if (options.S)
                    result.Q(UpdateTable(adapter, table));

                // Commits whatever is left since the last periodic commit.
                if (options.b)
                    CommitTransaction(ref transaction);
            } catch (Exception ex) {
                TextBuffer message = new TextBuffer();

                // A session error message, when present, replaces the generic one that names the
                // failing row number.
                if (!ConnectionStringUtil.IsNullOrEmpty(Session.r()))
                    message.Append(Session.r()).Append(Environment.NewLine);
                else
                    message.Append("Failed to cache row [").Append(rowCount).Append("] ").Append(ConnectionStringUtil.On(ex)).Append(Environment.NewLine);
                    
                // The exception is built before rollback, so a rollback failure is added to the
                // logged text only, not to the thrown message.
                result.n = new Exception(message.ToString(), ex);

                if (options.b) {
                    try {
                        RollbackTransaction(ref transaction);
                    } catch (Exception rollbackError) {
                        message.Append("Failed to rollback transaction ").Append(ConnectionStringUtil.On(rollbackError)).Append(Environment.NewLine);
                    }
                }

                if (Logger != null)
                    Logger.Log(0, "", message.ToString());

                throw result.n;
            } finally {
                table.Dispose();
                Session.p(adapter);
            }

            WriteResult writeResult = result;
            return writeResult;
        }

        protected internal virtual DbCommand CreateCommand2(SqlTable table, ColumnInfo[] columns, out DataTable dataTable) {
            string statement = BuildStatement(table, columns);

            if (Logger != null)
                Logger.Log(4, "", string.Concat("Preparing statement: [", statement, "]."));

            RebuildOptions rebuildOptions = Session.li();
            DbCommand command = Session.T().CreateCommand();
            command.CommandText = statement;
            // Inserted rows are not read back into the DataTable.
            command.UpdatedRowSource = UpdateRowSource.None;
            dataTable = new DataTable();

            for (int i = 0; i < columns.Length; i++) {
                ColumnInfo column = columns[i];
                DbParameter parameter = command.CreateParameter();
                parameter.SourceColumn = column.GetColumnAlias();
                parameter.ParameterName = new SqlValueExpression(string.Concat("@p", i + 1)).GetValueAsNamedParameter(rebuildOptions);
                command.Parameters.Add(parameter);
                dataTable.Columns.Add(new DataColumn(column.GetColumnAlias(), typeof(object)));
            }

            return command;
        }

        protected internal virtual void AddRowToTable(DataTable table, ColumnInfo[] columns, object[] values) {
            // The values array is copied into the row, so reusing it for the next row is fine.
            table.Rows.Add(values);
        }

        protected internal WriteResult UpdateTable(DbDataAdapter adapter, DataTable table) {
            WriteResult result = new WriteResult();

            try {
                result.bpl = adapter.Update(table);
            } catch (Exception) {
                throw;
            } finally {
                // Rows are cleared even when Update fails so the next batch never resends them.
                table.Rows.Clear();
            }

            return result;
        }

        protected internal DbTransaction StartTransaction() {
            return Session.T().BeginTransaction();
        }

        /// <summary>
        /// Leaves the reference null so the next row starts a fresh transaction; a null input is a
        /// no-op.
        /// </summary>
        protected internal void CommitTransaction(ref DbTransaction transaction) {
            if (transaction != null) {
                transaction.Commit();
                transaction.Dispose();
            }

            transaction = null;
        }

        protected internal void RollbackTransaction(ref DbTransaction transaction) {
            if (transaction != null) {
                transaction.Rollback();
                transaction.Dispose();
            }

            transaction = null;
        }

        /// <summary>
        /// Returns the index of the named column only if it is of type 5 or 6; otherwise -1 with a
        /// warning.
        /// </summary>
        protected internal int FindTimestampColumn(ColumnInfo[] columns, string columnName, bool ignoreCase) {
            int index = -1;

            if (columnName != null) {
                index = ColumnLookup.B(columns, columnName, ignoreCase);

                if (index > -1) {
                    int dataType = columns[index].GetDataType();

                    if (dataType != 6 && dataType != 5) {
                        if (Logger != null)
                            Logger.Log(SqlSession.aqn, "", "Unable to check timestamp value of the '" + columnName + "' column. It is not a valid datetime field.");

                        index = -1;
                    }
                }
            }

            return index;
        }

        /// <summary>
        /// Option bit 4 turns on the session's extra conversion flag.
        /// </summary>
        protected internal object ConvertValue(object value, ColumnInfo column, WriteOptions options) {
            int conversionFlags = 0;
            
            if (options.e(4))
                conversionFlags = SqlSession.G;

            object converted = Session.C(value, column.GetDataType(), conversionFlags);

            return converted;
        }

        /// <summary>
        /// Parameters are filled by position, so values must follow the order the command was built
        /// from.
        /// </summary>
        protected internal WriteResult ExecuteBatch(DbCommand command, ColumnInfo[] columns, object[] values) {
            for (int i = 0; i < columns.Length; i++) {
                command.Parameters[i].Value = values[i];
            }

            WriteResult result = new WriteResult();
            result.bpl = command.ExecuteNonQuery();

            return result;
        }

        protected internal KeyedRows<string, object> GetRowIndex() {
            return RowIndex;
        }
    }
}

/*
 * Updates existing rows in a table: for each incoming row, one UPDATE sets the non-key columns and
 * matches on the key columns. Execute gets the SQL text from BuildUpdateQuery and parses it to
 * list its parameters. Before the row loop, it maps each parameter name to a result set column
 * once. Each row then fills the parameters, logs them, and runs the parsed query through the
 * context, counting one written row per executed statement. All of this runs under the context's
 * lock, optionally in one transaction that any row failure rolls back.
 */
using System;
using System.Data;
using EvdeFen.Sql;
using EvdeFen.Sql.Util;
using MessageFormatter = Twitter.Connector.MessageFormatter2;

namespace Twitter.Connector
{
    //INSERT UPDATE MODE
    internal sealed class UpdateDuplicateOperation : WriteOperationBase
    {
        public UpdateDuplicateOperation(ProviderContext connection, EvdeFen.Sql.ILogger logger) : base(connection, logger) { }

        public override OperationResult Execute(IResultSet resultSet, SqlTable table, ColumnInfo[] columns, OperationRequest request)
        {
            OperationResult obj = new OperationResult();

            lock (Context.SyncRoot()) {

                // Keys and SET columns come from the columns argument, while parameter values come
                // from the result set metadata below.
                string sql = BuildUpdateQuery(table, columns);

                SqlParser parser = SqlParser.Parse(sql);

                QueryParameterCollection queryParameterCollection = new QueryParameterCollection();
                // Parameters are collected in the order the parsed statement lists them, and all
                // start as null.
                foreach(SqlValueExpression sqlValueExpression in parser.GetStatement().GetParameterList()) {
                    queryParameterCollection.Add(new QueryParameter(sqlValueExpression.GetParameterName(), (object) null));
                }

                ColumnInfo[] columnInfoArray = resultSet.GetMetadata();
                // array[i] holds the result set column index for parameter i, or -1 when no column
                // matches.
                int[] array = new int[queryParameterCollection.Size()];
                for(int i = 0; i < queryParameterCollection.Size(); ++i) {
                    QueryParameter parameter = queryParameterCollection.Get(i);
                    array[i] = -1;
                    for(int k = 0; k < columnInfoArray.Length; ++k) {
                        // The match ignores case and compares against "@" plus the alias, or plus
                        // the column name when the alias is empty. Example: parameter "@Id" and a
                        // metadata column with an empty alias and name "ID" match, so array[i]
                        // becomes that column's index.
                        if (!StringHelper.EqualsIgnoreCase(parameter.GetName(), "@" + ( StringHelper.IsNullOrEmpty(columnInfoArray[k].GetColumnAlias()) ? columnInfoArray[k].GetColumnName() : columnInfoArray[k].GetColumnAlias() ))) {
                            continue;
                        }
                        array[i] = k;
                        // If several columns share a name, the first match wins.
                        break;
                    }
                }

                SQLQuery sQLQuery = new SQLQuery(parser, 1);
                if (request.SingleTransaction) {
                    this.Context.BeginTransaction();
                }
                // BeginTable is called for the target table before any row is written.
                Context.BeginTable(table);
                try {
                    while(resultSet.Next()) {
                        IResultSet resultSet2 = null;
                        try {
                            TextBuilder builder = null;
                            for(int i = 0; i < array.Length; ++i) {
                                QueryParameter parameter = queryParameterCollection.Get(i);
                                int num2 = array[i];
                                object value = null;
                                ColumnInfo columnInfo = null;
                                // A parameter with no matching column is bound to null for every
                                // row.
                                if (num2 != -1) {
                                    columnInfo = columnInfoArray[num2];
                                    value = resultSet.GetValue(num2);
                                }
                                parameter.SetValue(value);
                                // The parameter description text is built only when a logger
                                // exists.
                                if (Logger != null) {
                                    if (builder == null) {
                                        builder = new TextBuilder();
                                    } else {
                                        builder.Append(", ");
                                    }
                                    if (columnInfo != null) {
                                        builder.Append(MessageFormatter.E("[Parameter Column:{0}, DataType:{1}, Value:{2}]", columnInfo.GetColumnName(), columnInfo.GetDataType(), (value == null) ? "<NULL>" : value));
                                    } else {
                                        builder.Append(MessageFormatter.E("[Parameter Column:{0}, DataType:{1}, Value:{2}]", parameter.GetName(), "<UNKNOWN>", "<NULL>"));
                                    }
                                }
                            }
                            if (Logger != null) {
                                Logger.Log(ProviderContext.LogProgress, "", MessageFormatter.E("Prepared Parameters: {0}.", builder.ToString()));
                            }
                            resultSet2 = Context.ExecuteQuery(sQLQuery, queryParameterCollection, 0);
                            // This counts executed statements, not rows the database reports as
                            // changed, so a statement that matches no row still adds one.
                            obj.RowsWritten++;
                        } catch (System.Exception e) {
                            if (Logger != null) {
                                Logger.Log(2, "", "Updating duplicate row is failed. Error:{0}", StringHelper.GetMessage(e));
                            }
                            // The exception is rethrown after logging, which ends the loop; the
                            // outer catch then rolls back when SingleTransaction is set.
                            throw;
                        } finally {
                            // Each row's result is closed, even when the statement failed.
                            if (resultSet2 != null)
                                resultSet2.Close();
                        }
                    }
                    if (request.SingleTransaction) {
                        this.Context.CommitTransaction();
                    }
                } catch (System.Exception) {
                    if (request.SingleTransaction) {
                        this.Context.RollbackTransaction();
                    }
                    throw;
                }
                if (Logger != null) {
                    // This is reached only when every row succeeded.
                    Logger.Log(5, "", "Updating duplicate row is successful. Effected Row: {0}", obj.RowsWritten + "");
                }
            }
            return obj;
        }

        protected internal override string BuildStatement(SqlTable sqlTable, ColumnInfo[] columns)
        {
            // Returns null; Execute builds its SQL through BuildUpdateQuery instead.
            return null;
        }

        /// <summary>
        /// Key columns go to the WHERE clause and the rest to SET, both named "@" plus the column
        /// name. If no column is a key, an exception is thrown.
        /// </summary>
        protected internal string BuildUpdateQuery(SqlTable sqlTable, ColumnInfo[] columns)
        {
            SqlUpdateStatement sqlUpdateStatement = new SqlUpdateStatement(null);
            SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
            SqlConditionNode whereClause = null;
            for(int i = 0; i < columns.Length; i++) {
                ColumnInfo columnInfo = columns[i];
                string text = columnInfo.GetColumnName();
                if (columnInfo.GetIsKey()) {
                    // Example: columns Id (key), Text and Lang give SET Text = @Text, Lang = @Lang
                    // WHERE Id = @Id. A second key column is joined with AND.
                    SqlCriteria left = new SqlCriteria(new SqlGeneralColumn(columnInfo.GetColumnName()), ComparisonType.EQUAL, new SqlValueExpression("@" + text));
                    if (whereClause == null) {
                        whereClause = left;
                    } else {
                        whereClause = new SqlCondition(whereClause, SqlLogicalOperator.And, left);
                    }
                } else {
                    SqlGeneralColumn item = new SqlGeneralColumn(columnInfo.GetColumnName(), new SqlValueExpression("@" + text));
                    sqlCollection.Add(item);
                }
            }
            if (whereClause == null) {
                // Because this throws before any parameter mapping, Execute fails before a
                // transaction is begun or any row is read.
                throw new InvalidOperationException("No key column is defined for the update.");
            }
            sqlUpdateStatement.SetColumns(sqlCollection);
            sqlUpdateStatement.SetTable(sqlTable);
            sqlUpdateStatement.SetCriteria(whereClause);
            // The text comes from SqlBuilder rather than Context.ToSql, and Execute parses it back
            // with SqlParser to obtain its parameters.
            SqlBuilder sqlBuilder = SqlBuilder.CreateBuilder();
            sqlBuilder.SetStatement(sqlUpdateStatement);
            return sqlBuilder.Build();
        }
    }
}

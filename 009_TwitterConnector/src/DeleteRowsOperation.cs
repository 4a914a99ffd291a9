/*
 * Deletes rows from a table by running one parameterised DELETE per incoming row, matching every
 * given column for equality. Execute builds the command from the result set metadata under the
 * context's lock. It then hands the rows to the base class's WriteRows, bracketed by BeginTable
 * and EndTable. BuildStatement supplies the DELETE text.
 */
using EvdeFen.Sql;
using System.Data;
using EvdeFen.Sql.Util;

namespace Twitter.Connector
{
    internal sealed class DeleteRowsOperation : WriteOperationBase
    {
        public DeleteRowsOperation(ProviderContext connection, EvdeFen.Sql.ILogger logger) : base(connection, logger) { }

        public override OperationResult Execute(IResultSet resultSet, SqlTable table, ColumnInfo[] columns, OperationRequest request)
        {
            OperationResult obj = null;
            System.Data.Common.DbCommand dbCommand = null;
            try {
                // The lock is held for the whole command build and row write, so other users of
                // the same context cannot interleave.
                lock (Context.SyncRoot()) {
                    dbCommand = BuildCommand(table, resultSet.GetMetadata(), out DataTable dataTable);
                    OperationRequest options = request.Copy();
                    // Negative values are clamped to 0 on the object returned by Copy, not on the
                    // request that was passed in.
                    if (options.RowsPerTransaction < 0)
                        options.RowsPerTransaction = 0;
                    try {
                        Context.BeginTable(table);
                        obj = WriteRows(dbCommand, dataTable, resultSet, columns, options);
                    } finally {
                        // EndTable runs even if WriteRows throws, so it always pairs with
                        // BeginTable.
                        Context.EndTable(table);
                    }
                }
            } finally {
                if (dbCommand != null)
                    dbCommand.Dispose();
            }
            // Callers get an empty result instead of null.
            if (obj == null)
                obj = new OperationResult();
            return obj;
        }

        protected internal override string BuildStatement(SqlTable sqlTable, ColumnInfo[] columns)
        {
            SqlConditionNode sqlConditionNode = null;
            // Example: columns aliased Id and Name give the criteria Id = @p1 AND Name = @p2.
            // Parameter numbers follow array position, starting at 1.
            for(int i = 0; i < columns.Length; i++) {
                SqlGeneralColumn right = new SqlGeneralColumn(columns[i].GetColumnAlias());
                SqlValueExpression right2 = new SqlValueExpression("@p" + (i + 1));
                if (sqlConditionNode == null) {
                    sqlConditionNode = new SqlCriteria(right, ComparisonType.EQUAL, right2);
                } else {
                    sqlConditionNode = new SqlCondition(sqlConditionNode, SqlLogicalOperator.And, new SqlCriteria(right, ComparisonType.EQUAL, right2));
                }
            }
            SqlDeleteStatement sqlDeleteStatement = new SqlDeleteStatement(null);
            sqlDeleteStatement.SetTable(sqlTable);
            sqlDeleteStatement.SetCriteria(sqlConditionNode);
            return Context.ToSql(sqlDeleteStatement);
        }
    }
}

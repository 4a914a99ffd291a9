/*
 * Holds a query statement, its target table and an execution context, and runs the statement
 * through the context with the given parameters and row limit.
 */
using System;
using EvdeFen.Sql;
using System.Numerics;
using System.Resources;
using Vn = System.Type;
namespace ODataProvider
{
	internal class QueryExecutor
	{
		private SqlQueryStatement statement;

		private ExecutionContext context;

		private SqlTable table;

		public QueryExecutor(ExecutionContext executionContext, SqlQueryStatement queryStatement, SqlTable sqlTable)
		{
			this.statement = queryStatement;
			this.table = sqlTable;
			this.context = executionContext;
		}

		public IResultSet Execute(QueryParameterCollection parameters, int maxRows)
        {
            // When mocking is on, the statement is only logged to the console, and the query is
            // still passed to the context afterwards.
            if (WrappedDataAccess.MockQueries)
            {
                Console.Out.WriteLine("*** Executing mocked query *** " + this.statement);
            }
            return this.context.ExecuteQuery(this.statement, parameters, maxRows, null, this.table);
        }
	}
}

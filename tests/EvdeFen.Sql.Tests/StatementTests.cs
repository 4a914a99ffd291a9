/*
 * Runs commands through a Connection whose data access is a chain of ProxyIDataAccess links.
 * ItemsAccess sits at the end of the chain and records the query and parameters that reach it, so
 * the test can check what the statement factory and the chain pass along. The test also covers a
 * stored-procedure command and text that fails to parse.
 */
using System.Data;
using EvdeFen.Sql;
using Xunit;

namespace EvdeFen.Sql.Tests
{
    /// <summary>A command's statement runs through the connection's data access chain.</summary>
    public class StatementTests
    {
        /// <summary>The last link of a chain: answers queries on Items and records what reached it.</summary>
        private sealed class ItemsAccess : ProxyIDataAccess
        {
            /// <summary>
            /// Left as set by the last SELECT that reached this link, and still null if none has.
            /// </summary>
            public SQLQuery LastQuery;
            public QueryParameterCollection LastParameters;

            public ItemsAccess() : base(null, null)
            {
            }

            /// <summary>
            /// Only statements that parse to a SELECT are recorded here; any other kind of
            /// statement goes to the base implementation.
            /// </summary>
            public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior)
            {
                if (sqlQuery.GetQuery().GetSelect() == null)
                    return base.ExecuteQuery(sqlQuery, commandParameters, behavior);
                LastQuery = sqlQuery;
                LastParameters = commandParameters;
                // Returning no result set is enough, because the test checks what arrived and not
                // what came back.
                return null;
            }
        }

        [Fact]
        public void StatementRunsThroughTheChainWithItsParameters()
        {
            ItemsAccess last = new ItemsAccess();
            // The connection's access is a proxy whose next link is last, so queries reach
            // ItemsAccess only after passing through the outer link.
            Connection connection = new Connection(null, new ProxyIDataAccess(null, last), TimeZoneOption.Default);
            Statement statement = connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.Text, "SELECT * FROM [Items] WHERE Id = @id");
            // The statement's cursor is named after the table it selects from.
            Assert.Equal("Items", statement.GetCursor().GetAlias());

            QueryParameterCollection parameters = new QueryParameterCollection();
            parameters.Add(new QueryParameter("@id", ColumnInfo.DATA_TYPE_INTEGER, 5));
            statement.ExecuteResultSet(parameters);
            // The command type reaches the end of the chain as the CommandType.Text value, which
            // is 1.
            Assert.Equal(1, last.LastQuery.GetCommandType());
            // The parameter was added as @id but is found here under the name id.
            Assert.Equal("5", last.LastParameters.Get("id").GetValueAsString());

            Statement procedure = connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.StoredProcedure, "AddList");
            Assert.Equal("AddList", procedure.GetQuery().GetExec().GetTableName());
            // A stored-procedure command becomes an EXEC of that procedure, and ItemsAccess passes
            // EXEC to its base implementation, where executing it throws NotSupportedException.
            Assert.Throws<System.NotSupportedException>(() => procedure.ExecuteResultSet(null));

            Statement broken = connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.Text, "SELEC 1");
            // Creating the statement from "SELEC 1" succeeds; the parse error is only thrown as
            // SqlParseException when the statement is run.
            Assert.Throws<SqlParseException>(() => broken.ExecuteResultSet(null));
        }
    }
}

/*
 * Runs SQL through a connection's data access against the metadata tables sys_tables,
 * sys_tablecolumns and their joins. It checks that tables and columns come from the schema
 * scripts, that GROUP BY, aggregates, DISTINCT and a join are computed over them, and that a
 * non-SELECT statement fails with code 400. No Open call is made; every query goes through an
 * unopened connection.
 */
using System.Collections.Generic;
using System.Data.CData.Twitter;
using EvdeFen.Sql;
using Xunit;

namespace Twitter.Tests
{
    public class MetadataTests
    {
        /// <summary>
        /// Finds the named column's index (the last match if the name repeats), then drains the
        /// result, reading that column as a string. Afterwards the result is exhausted, and a name
        /// that is not found leaves the index at -1.
        /// </summary>
        private static List<string> Column(IResultSet result, string name)
        {
            int index = -1;
            ColumnInfo[] columns = result.GetMetadata();
            for (int i = 0; i < columns.Length; i++)
                if (columns[i].GetColumnName() == name)
                    index = i;
            List<string> values = new List<string>();
            while (result.Next())
                values.Add((string)result.GetValue(index));
            return values;
        }

        [Fact]
        public void SysTablesAndTableColumnsAnswerFromTheSchemaScripts()
        {
            // Behind the licence check: sys_ tables go down the connection's chain to the
            // metadata tables, which list the schema scripts' tables and a table's columns.
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=at"))
            {
                IResultSet tables = connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("SELECT TableName FROM sys_tables WHERE TableName LIKE 'Tw%'"), 1), new QueryParameterCollection(), 0);
                // Only the selected TableName column comes back, so the projection is applied.
                Assert.Equal(1, tables.GetColumnCount());
                Assert.Contains("Tweets", Column(tables, "TableName"));

                IResultSet columns = connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("SELECT * FROM sys_tablecolumns WHERE TableName = 'Tweets'"), 1), new QueryParameterCollection(), 0);
                List<string> names = Column(columns, "ColumnName");
                Assert.Contains("ID", names);
                // The list holds the table's own columns; TableName, the filter column of
                // sys_tablecolumns, is not among them.
                Assert.DoesNotContain("TableName", names);
            }
        }

        /// <summary>
        /// Drains the result into object arrays sized by its column count, one array per row.
        /// </summary>
        private static List<object[]> Rows(TwitterConnection connection, string sql)
        {
            IResultSet result = connection.GetDataAccess().ExecuteQuery(new SQLQuery(SqlParser.Parse(sql), 1), new QueryParameterCollection(), 0);
            List<object[]> rows = new List<object[]>();
            while (result.Next())
            {
                object[] row = new object[result.GetColumnCount()];
                for (int i = 0; i < row.Length; i++) row[i] = result.GetValue(i);
                rows.Add(row);
            }
            return rows;
        }

        [Fact]
        public void GroupByDistinctAndAJoinOfTheMetadataTablesRunInMemory()
        {
            // The data tables stop at the hidden client id before any request, so the enhanced
            // layer of the chain is shown on the metadata tables, which answer without one.
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=at"))
            {
                List<object[]> columns = Rows(connection, "SELECT ColumnName, Ordinal FROM sys_tablecolumns WHERE TableName = 'Tweets'");
                decimal size = 0;
                // The sum is built as a decimal because Assert.Equal on object arrays compares
                // each element with Equals, so the SUM value must match in type as well as value,
                // while COUNT is compared with the int columns.Count.
                foreach (object[] row in columns) size += System.Convert.ToDecimal(row[1]);
                Assert.Equal(new object[] { "Tweets", columns.Count, size }, Assert.Single(Rows(connection, "SELECT TableName, COUNT(*) AS n, SUM(Ordinal) FROM sys_tablecolumns WHERE TableName = 'Tweets' GROUP BY TableName")));
                Assert.Equal("Tweets", Assert.Single(Rows(connection, "SELECT DISTINCT TableName FROM sys_tablecolumns WHERE TableName = 'Tweets'"))[0]);
                List<object[]> joined = Rows(connection, "SELECT t.TableName, c.ColumnName FROM sys_tables t JOIN sys_tablecolumns c ON c.TableName = t.TableName WHERE t.TableName = 'Tweets'");
                // The join must yield the same column names, in the same order, as the plain
                // sys_tablecolumns query.
                Assert.Equal(columns.ConvertAll(r => r[0]), joined.ConvertAll(r => r[1]));
            }
        }

        [Fact]
        public void MetadataTablesRefuseAnyStatementButSelect()
        {
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=at"))
            {
                Twitter.Connector.ConnectorException ex = Assert.Throws<Twitter.Connector.ConnectorException>(() => connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("DELETE FROM sys_tables WHERE TableName = 'Tweets'"), 1), new QueryParameterCollection(), 0));
                // The refusal carries its code as the string "400".
                Assert.Equal("400", ex.GetCode());
            }
        }
    }
}

using System.Collections.Generic;
using System.Data.CData.Twitter;
using EvdeFen.Sql;
using Xunit;

namespace Twitter.Tests
{
    public class MetadataTests
    {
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
                Assert.Equal(1, tables.GetColumnCount());
                Assert.Contains("Tweets", Column(tables, "TableName"));

                IResultSet columns = connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("SELECT * FROM sys_tablecolumns WHERE TableName = 'Tweets'"), 1), new QueryParameterCollection(), 0);
                List<string> names = Column(columns, "ColumnName");
                Assert.Contains("ID", names);
                Assert.DoesNotContain("TableName", names);
            }
        }

        [Fact]
        public void MetadataTablesRefuseAnyStatementButSelect()
        {
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=at"))
            {
                Twitter.Connector.ConnectorException ex = Assert.Throws<Twitter.Connector.ConnectorException>(() => connection.GetDataAccess().ExecuteQuery(
                    new SQLQuery(SqlParser.Parse("DELETE FROM sys_tables WHERE TableName = 'Tweets'"), 1), new QueryParameterCollection(), 0));
                Assert.Equal("400", ex.GetCode());
            }
        }
    }
}

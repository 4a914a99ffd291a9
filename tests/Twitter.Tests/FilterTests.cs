/*
 * Runs a SQL statement through the filter translator against the Tweets columns and checks the
 * request items that come back. A plain ID range becomes id[>] and id[<] entries. An equality
 * mixed with a range on the same column, or an OR, throws ConnectorException while enhanced SQL
 * support is off.
 */
using EvdeFen.Sql;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class FilterTests
    {
        private static ItemBag Translate(string sql, bool enhanced)
        {
            SqlParser query = SqlParser.Parse(sql);
            ConnectionInfo connection = new ConnectionInfo();
            ColumnSource columns = new ColumnSource(connection.GetColumns("", "", "Tweets"));
            FilterTranslator translator = new FilterTranslator();
            translator.SetEnhancedSqlSupport(enhanced);
            return translator.TranslateStatement(query.GetStatement(), new QueryParameterCollection(), columns);
        }

        [Fact]
        public void IdRangeOnTweetsBecomesRequestItems()
        {
            ItemBag items = Translate("SELECT * FROM Tweets WHERE ID > 100 AND ID < 200", false);
            // Each item key carries the operator in brackets after the column name, and its value
            // stays a string.
            Assert.Equal("100", items.Get("id[>]"));
            Assert.Equal("200", items.Get("id[<]"));
        }

        [Fact]
        public void FiltersTheServiceCannotTakeAreRefusedWithoutEnhancedSql()
        {
            Assert.Throws<ConnectorException>(() => Translate("SELECT * FROM Tweets WHERE ID = 5 AND ID > 2", false));
            Assert.Throws<ConnectorException>(() => Translate("SELECT * FROM Tweets WHERE ID = 5 OR ID = 6", false));
        }
    }
}

/*
 * The MySQL connection string builder is checked on its own and through a connection: it parses
 * keywords into properties, writes them back, refuses unknown keywords, and replaces a
 * connection's settings when its string is set again.
 */
using System.Data.CData.MySQL;
using Xunit;

namespace MySQL.Tests
{
    public class ConnectionStringBuilderTests
    {
        // The add-in's connection string (DataProvider/MySQL.vb): Server, Database, User, Password, Port.
        [Fact]
        public void ReadsTheAddInConnectionStringAndWritesItBack()
        {
            // The password holds ; and =, so it is double-quoted. The builder gives it back
            // unquoted, and ConnectionString must quote it again for the second parse to yield
            // p;w=1.
            var b = new MySQLConnectionStringBuilder("Server=127.0.0.1;Database=dp_test;User=dp;Password=\"p;w=1\";Port=3307");
            Assert.Equal("127.0.0.1", b.Server);
            Assert.Equal("dp_test", b.Database);
            Assert.Equal("dp", b.User);
            Assert.Equal("p;w=1", b.Password);
            Assert.Equal("3307", b.Port);

            var again = new MySQLConnectionStringBuilder(b.ConnectionString);
            Assert.Equal("p;w=1", again.Password);
            Assert.Equal("3307", again.Port);
        }

        [Fact]
        public void UnknownKeywordIsRefused()
        {
            Assert.Throws<System.ArgumentException>(() => new MySQLConnectionStringBuilder("NoSuchSetting=1"));
        }

        [Fact]
        public void ANewConnectionStringReplacesTheSettingsTheConnectionHadRead()
        {
            var connection = new MySQLConnection("Server=127.0.0.1;Database=first");
            Assert.Equal("first", connection.Database);

            connection.ConnectionString = "Server=127.0.0.1;Database=second";
            Assert.Equal("second", connection.Database);
        }
    }
}

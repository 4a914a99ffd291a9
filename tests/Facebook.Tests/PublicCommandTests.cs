using System;
using System.Data;
using System.Data.CData.Facebook;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    public class PublicCommandTests
    {
        [Fact]
        public void AddInPageReadStopsAtTheLicenceCheckBeforeAnyRequest()
        {
            // The add-in's read (DynamicLikes): connection with a placeholder runtime key, command
            // with the ID parameter, adapter fill. The key is refused at execution, before the
            // statement reaches the Graph server.
            using (LocalGraphServer server = new LocalGraphServer(r => "{\"id\":\"1\"}"))
            using (FacebookConnection conn = new FacebookConnection("OAuthAccessToken=page-token;ProxyServer=127.0.0.1;ProxyPort=" + server.Port + ";SSLServerCert=" + server.Thumbprint))
            {
                conn.RuntimeLicense = "YOUR_RUNTIME_LICENSE";
                using (FacebookCommand cmd = new FacebookCommand("SELECT * FROM Pages WHERE ID = @ID", conn))
                {
                    cmd.Parameters.Add(new FacebookParameter("@ID", "1"));
                    using (FacebookDataAdapter da = new FacebookDataAdapter(cmd))
                    {
                        Exception ex = Record.Exception(() => da.Fill(new DataTable()));
                        ConnectorException licence = ex as ConnectorException ?? ex?.InnerException as ConnectorException;
                        Assert.NotNull(licence);
                        Assert.StartsWith("LicenseException", licence.GetCode());
                    }
                }
                Assert.Empty(server.Requests);
            }
        }

        [Fact]
        public void ANewConnectionStringReplacesTheOneReadBefore()
        {
            // The string is read once (its builder is cached), then replaced: the open session
            // takes the settings of the new string.
            using (FacebookConnection conn = new FacebookConnection("OAuthAccessToken=old-token"))
            {
                Assert.Contains("old-token", conn.ConnectionString);
                conn.ConnectionString = "OAuthAccessToken=new-token";
                conn.Open();
                Assert.Equal("new-token", conn.DataConnection.GetConnectionProperty("OAuthAccessToken"));
            }
        }

        [Fact]
        public void TextsThatDifferOnlyInTheCaseOfALiteralAreParsedApart()
        {
            FacebookCommand cmd = new FacebookCommand();
            cmd.GetSqlParser("SELECT * FROM Pages WHERE Name = 'Example'");
            EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria)cmd.GetSqlParser("SELECT * FROM Pages WHERE Name = 'example'").GetStatement().GetCriteria();
            Assert.Equal("example", criteria.GetRight().Evaluate().GetValueAsString(""));
        }
    }
}

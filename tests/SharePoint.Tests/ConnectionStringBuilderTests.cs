using System.Data.CData.SharePoint;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>The connection string the add-in builds for SharePoint on premises, as the provider reads it.</summary>
    public class ConnectionStringBuilderTests
    {
        [Fact]
        public void TheAddInsConnectionStringSetsTheSettings()
        {
            SharePointConnectionStringBuilder builder = new SharePointConnectionStringBuilder(
                "User=CORP\\ann;Password='p;w=d';Auth Scheme=NTLM;URL=http://127.0.0.1:8080/sites/test;Share Point Edition=SharePoint On-Premise;");

            Assert.Equal("CORP\\ann", builder.User);
            Assert.Equal("p;w=d", builder.Password);
            Assert.Equal("NTLM", builder.AuthScheme);
            Assert.Equal("http://127.0.0.1:8080/sites/test", builder.URL);
            Assert.Equal("SharePoint On-Premise", builder.SharePointEdition);
            // The text it gives back reads as the same settings, the quoted value quoted again.
            SharePointConnectionStringBuilder again = new SharePointConnectionStringBuilder(builder.ConnectionString);
            Assert.Equal("p;w=d", again.Password);
            Assert.Equal(builder.ConnectionString, again.ConnectionString);
        }
    }
}

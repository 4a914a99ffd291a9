/*
 * Checks that the connection string builder maps keywords written with and without spaces to its
 * properties. It also checks that a quoted value containing a semicolon survives a round trip
 * through ConnectionString, and that an unknown keyword throws ArgumentException.
 */
using System.Data.CData.Twitter;
using Xunit;

namespace Twitter.Tests
{
    public class ConnectionStringBuilderTests
    {
        [Fact]
        public void ParsesQuotedValuesAndWritesThemBack()
        {
            // The quotes keep "a;b" as one value instead of letting the semicolon end the pair,
            // and Readonly=true becomes a bool.
            var b = new TwitterConnectionStringBuilder(
                "OAuth Access Token=abc; ProxyServer=127.0.0.1;ProxyPort=8080;Search Terms=\"a;b\";Readonly=true");
            Assert.Equal("abc", b.OAuthAccessToken);
            Assert.Equal("127.0.0.1", b.ProxyServer);
            Assert.Equal("8080", b.ProxyPort);
            Assert.Equal("a;b", b.SearchTerms);
            Assert.True(b.Readonly);

            var again = new TwitterConnectionStringBuilder(b.ConnectionString);
            Assert.Equal("a;b", again.SearchTerms);
            Assert.Equal("abc", again.OAuthAccessToken);
        }

        [Fact]
        public void UnknownKeywordIsRefused()
        {
            Assert.Throws<System.ArgumentException>(() => new TwitterConnectionStringBuilder("NoSuchSetting=1"));
        }
    }
}

/*
 * Exercises the public connection-string builder: it reads keywords in spaced display form or
 * property form, in any case, and survives a round trip through ConnectionString. It also drops
 * old settings when the whole string is replaced, and it rejects unknown keywords.
 */
using System;
using System.Data.CData.GoogleCalendar;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class ConnectionStringBuilderTests
    {
        [Fact]
        public void ReadsSettingsByDisplayOrPropertyNameAndWritesThemBack()
        {
            GoogleCalendarConnectionStringBuilder builder = new GoogleCalendarConnectionStringBuilder(
                "OAuth Access Token=abc;ProxyServer=127.0.0.1;proxy port=8080;SSLServerCert='*';Timeout=30");

            // '*' was quoted and comes back unquoted. ProxyPort and Timeout come back as strings,
            // and InitiateOAuth, never given, reads as OFF.
            Assert.Equal("abc", builder.OAuthAccessToken);
            Assert.Equal("127.0.0.1", builder.ProxyServer);
            Assert.Equal("8080", builder.ProxyPort);
            Assert.Equal("*", builder.SSLServerCert);
            Assert.Equal("30", builder.Timeout);
            Assert.Equal("OFF", builder.InitiateOAuth);

            GoogleCalendarConnectionStringBuilder again = new GoogleCalendarConnectionStringBuilder(builder.ConnectionString);
            Assert.Equal("abc", again.OAuthAccessToken);
            Assert.Equal("8080", again.ProxyPort);
        }

        /// <summary>A new connection string replaces the old one: settings only the old one held are not written back.</summary>
        [Fact]
        public void ANewConnectionStringDropsTheSettingsOfTheOldOne()
        {
            GoogleCalendarConnectionStringBuilder builder = new GoogleCalendarConnectionStringBuilder("OAuth Access Token=abc;Timeout=30");

            builder.ConnectionString = "OAuth Access Token=xyz";

            Assert.DoesNotContain("timeout", builder.ConnectionString);
        }

        [Fact]
        public void RejectsAnUnknownKeyword()
        {
            // The constructor itself throws, before any connection exists.
            Assert.Throws<ArgumentException>(() => new GoogleCalendarConnectionStringBuilder("NoSuchSetting=1"));
        }
    }
}

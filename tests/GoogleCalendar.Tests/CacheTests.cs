/*
 * Builds a native connection from an access token alone, prepares a CACHE statement through the
 * connection's platform services, and expects execution to throw with one exact message. No local
 * server is started, so the test pins the refusal itself.
 */
using System;
using System.Data;
using EvdeFen.Sql;
using GoogleCalendarProvider;
using Statement = GoogleCalendarProvider.Statement;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class CacheTests
    {
        /// <summary>
        /// A CACHE statement runs on the CACHE executor, which refuses it: the provider's supported
        /// features don't name the cache.
        /// </summary>
        [Fact]
        public void CacheStatementIsRefusedByTheProvidersFeatures()
        {
            NativeConnectionImpl connection = new NativeConnectionImpl(ProviderSettings.ProviderFrameworkName);
            ObjectDictionary settings = new ObjectDictionary();
            settings["OAuthAccessToken"] = "test-token";
            connection.SetProperties(settings);
            Statement statement = connection.GetPlatformServices().CreateStatement(connection, (int)CommandType.Text,
                "CACHE [WorkCopy] SELECT * FROM [Work]");

            // ThrowsAny takes any exception type, so only the message text is pinned, and it has
            // to match exactly.
            Exception e = Assert.ThrowsAny<Exception>(() => statement.Execute(new QueryParameterCollection()));
            Assert.Equal("The provider does not allow the CACHE operation.", e.Message);
        }
    }
}

/*
 * Checks that a public command on a connection with a runtime licence key it does not accept
 * throws when a reader is requested. The message must contain the word license, in any case.
 */
using System;
using System.Data.CData.GoogleCalendar;
using Xunit;

namespace GoogleCalendar.Tests
{
    public class LicenseTests
    {
        /// <summary>No licence validator is to be had, so the public command refuses to run any query.</summary>
        [Fact]
        public void TheCommandRefusesToRunWithoutAValidLicense()
        {
            using (GoogleCalendarConnection connection = new GoogleCalendarConnection("OAuth Access Token=abc;ProxyServer=127.0.0.1;ProxyPort=9"))
            {
                connection.RuntimeLicense = "placeholder-key";
                GoogleCalendarCommand command = connection.CreateCommand();
                command.CommandText = "SELECT * FROM [Calendars]";

                // ThrowsAny and a case-insensitive substring leave the exception type and its
                // exact wording free.
                Exception e = Assert.ThrowsAny<Exception>(() => command.ExecuteReader());
                Assert.Contains("license", e.Message, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}

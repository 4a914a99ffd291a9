/*
 * Checks that a connection reads its user-defined views file again each time it opens. The test
 * writes a JSON file that defines one view and opens a connection against a local tasks server. It
 * then closes the connection, rewrites the file with a different view and opens it again,
 * expecting the listed views to follow the file.
 */
using System;
using System.Data.CData.SharePoint;
using System.IO;
using System.Linq;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// A connection that is closed and opened again builds its
    /// metadata chain again, so it reads the view definitions as they are now.
    /// </summary>
    public class UserDefinedViewTests
    {
        [Fact]
        public void AReopenedConnectionReadsItsDefinedViewsAgain()
        {
            // GetTempFileName creates an empty file on disk, so the finally block deletes it even
            // when an assertion fails.
            string views = Path.GetTempFileName();
            try
            {
                File.WriteAllText(views, "{ \"Writing\": { \"query\": \"SELECT ID, Title FROM [Tasks] WHERE Title = 'Write'\" } }");
                using (LocalSharePointServer server = PublicClassTests.TasksServer())
                using (SharePointConnection connection = new SharePointConnection("URL=" + server.Url + ";Other=UserDefinedViews=" + views + ";"))
                {
                    connection.Open();
                    // Assert.Equal compares the sequences in order: the file's view comes first,
                    // then Lists.
                    Assert.Equal(new[] { "Writing", "Lists" }, connection.GetConnectionSettings().GetViews(null, null, null).Select(v => v.GetTableName()));
                    connection.Close();
                    // The file is rewritten only while the connection is closed, so the second
                    // Open must read it anew; a definition kept from the first open would still
                    // report Writing.
                    File.WriteAllText(views, "{ \"Reading\": { \"query\": \"SELECT ID, Title FROM [Tasks] WHERE Title = 'Read'\" } }");
                    connection.Open();
                    Assert.Equal(new[] { "Reading", "Lists" }, connection.GetConnectionSettings().GetViews(null, null, null).Select(v => v.GetTableName()));
                }
            }
            finally
            {
                File.Delete(views);
            }
        }
    }
}

/*
 * Checks that procedures fill the outputs they declare and send the values they are given. One
 * test attaches a temporary file to a list item through an EXEC and reads back the URL and Result
 * row, deleting the file afterwards; the other runs UpdateRole directly with builder inputs and
 * inspects the request it sent.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data.CData.SharePoint;
using ODataProvider;
using Xunit;

namespace SharePoint.Tests
{
    /// <summary>
    /// The outputs a procedure declares are the ones it fills.
    /// </summary>
    public class ProcedureOutputTests
    {
        [Fact]
        public void AddAttachmentFillsItsResultOutput()
        {
            // A unique name under the temp folder keeps runs apart; the finally block removes the
            // file even when an assertion fails.
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(file, "hello");
            try
            {
                using (LocalSharePointServer server = new LocalSharePointServer())
                using (SharePointConnection connection = new SharePointConnection("User=ann;Password=pw;Auth Scheme=NTLM;URL=" + server.Url + ";Share Point Edition=SharePoint On-Premise;"))
                using (SharePointDataReader reader = PublicClassTests.Run(connection, "EXEC AddAttachment @File = '" + file + "', @List = 'Tasks', @ItemID = '1'"))
                {
                    // The server records attachments under "list/itemID", and only the file name,
                    // not its folder, is stored.
                    Assert.Equal(new List<string> { Path.GetFileName(file) }, server.Attachments["Tasks/1"]);
                    Assert.True(reader.Read());
                    Assert.Equal(server.Url + "Lists/Tasks/Attachments/1/" + Path.GetFileName(file), reader["URL"]);
                    // Result arrives here as the string "True", not a bool.
                    Assert.Equal("True", reader["Result"]);
                }
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void UpdateRoleSendsTheNewName()
        {
            using (LocalSharePointServer server = new LocalSharePointServer())
            {
                // BuilderState holds the procedure's inputs by lower-case key; siteurl points at
                // the local server and authscheme NONE skips credentials.
                BuilderState input = new BuilderState();
                input.PutValue("siteurl", server.Url);
                input.PutValue("authscheme", "NONE");
                input.PutValue("name", "Readers");
                input.PutValue("newname", "Viewers");
                // The local server has no answer for UpdateRoleDefInfo: the request it was sent is what counts.
                Record.Exception(() => new UpdateRole().Execute(new CommandArguments(input)));

                Assert.Contains(server.Requests, r => r.Body.Contains("<oldRoleName>Readers</oldRoleName>") && r.Body.Contains("<roleName>Viewers</roleName>"));
            }
        }
    }
}

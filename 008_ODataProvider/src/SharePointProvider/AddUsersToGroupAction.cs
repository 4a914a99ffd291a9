/*
 * Adds users to one group. Execute fills a ConfigWriterFluent entry for each index below
 * statement.BS("loginname") with the name, login name, email and notes, then calls writer.Fl with
 * the group input. Afterwards, the values the writer reports for index 0, plus the group input,
 * are set as outputs and Bt is called once. A call with several users therefore reports only the
 * first. A ProviderException is logged and rethrown as ActivityException.
 */
namespace SharePointProvider
{
    internal class AddUsersToGroupAction : IOperation
    {
        private ConfigWriterFluent writer;

        ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            writer = new ConfigWriterFluent();

            SharePointConnectionBuilder.WriteFluentConnectionSettings(statement, writer);

            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                writer.FQ("UsePlatformHTTPClient=true");
            }

            try
            {

                // The loop length comes from loginname, the required input; writer.b() runs at the
                // start of each pass before any values for index i are set.
                for (int i = 0; i < statement.BS("loginname"); i++)
                {
                    writer.b();

                    // name, email and notes are set only for indexes where they have entries, so
                    // their lists may be shorter than loginname.
                    if (statement.BS("name") > i)
                        writer.oo(i, statement.Kl("name", i));

                    if (statement.BS("loginname") > i)
                        writer.ob(i, statement.Kl("loginname", i));

                    if (statement.BS("email") > i)
                        writer.q(i, statement.Kl("email", i));

                    if (statement.BS("notes") > i)
                        writer.oV(i, statement.Kl("notes", i));


                }
                // Fl receives the group name after all user entries are filled; it is the last
                // writer call inside the try.
                writer.Fl(statement.BQ("group"));
            }
            catch (ProviderException err)
            {
                SharePointConnectionBuilder.LogFluentAuthenticationFailure(statement, writer, err);
                throw new ActivityException(err);
            }

            statement.Kx("name", writer.FU(0));
            statement.Kx("loginname", writer.FG(0));

            // email and notes become empty strings when the writer returns null; name and
            // loginname are set as returned.
            statement.Kx("email", writer.Ft(0) ?? "");
            statement.Kx("notes", writer.FA(0) ?? "");
            // The group output echoes the input, with null turned into an empty string.
            statement.Kx("group", statement.BQ("group") ?? "");

            // Bt runs once, after every output is set, and the details log follows it.
            statement.Bt();

            SharePointConnectionBuilder.LogFluentAuthenticationDetails(statement, writer);
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            string schema = "<mirorel:info desc='Adds usres to a group on the SharePoint site.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + "<input name=loginname#          desc='The login name of the user.' required='true' />"
                + "<input name=name#              desc='The name of the role to be added.'/>"
                + "<input name=email#             desc='The email address of the user.' />"
                + "<input name=notes#             desc='Optional notes concerning the user.' />"
                + "<input name=group              desc='The name of the group to add users to.' required='true' />"
               + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
               + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<output name=name              desc='The name of the role to be added.'/>"
                + "<output name=loginname         desc='The login name of the user.' />"
                + "<output name=email             desc='The email address of the user.' />"
                + "<output name=notes             desc='Optional notes concerning the user.' />"
                + "<output name=group             desc='The name of the group to add users to.' />"
                + "</mirorel:info>";
            return schema;
        }
    }
}

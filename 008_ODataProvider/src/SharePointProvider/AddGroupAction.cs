/*
 * Adds groups through a ConfigWriterFluent. Execute applies the connection settings and fills one
 * writer entry for each index below statement.BS("name"). Each entry takes the matching
 * description, owner login, default login and owner type. After the loop, writer.G() is called
 * once. The values the writer reports at index 0 are then set as outputs, so a call that adds
 * several groups reports only the first. A ProviderException from the loop or from G() is logged
 * and rethrown as ActivityException; other exception types propagate as they are.
 */
using System;



namespace SharePointProvider
{
    internal class AddGroupAction : IOperation
    {
        /// <summary>
        /// Held as a field, but only Execute uses it.
        /// </summary>
        private ConfigWriterFluent writer;

        private ListQueryStatement statement;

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
                int pos;
                // There is one pass per index below statement.BS("name"), and writer.a() runs at
                // the start of each pass before any value for that index is set.
                for (pos = 0; pos < statement.BS("name"); pos++)
                {
                    writer.a();

                    // Each optional input is set for index pos only when statement.BS for that
                    // input exceeds pos. With two names and one description, for example, index 1
                    // gets no description.
                    if (statement.BS("name") > pos)
                    {
                        writer.G(pos, statement.Kl("name", pos));
                    }

                    if (statement.BS("description") > pos)
                    {
                        writer.a(pos, statement.Kl("description", pos));
                    }

                    if (statement.BS("ownerlogin") > pos)
                    {
                        writer.s(pos, statement.Kl("ownerlogin", pos));
                    }

                    if (statement.BS("defaultlogin") > pos)
                    {
                        writer.b(pos, statement.Kl("defaultlogin", pos));
                    }

                    if (statement.BS("ownertype") > pos)
                    {
                        // The comparison uses ToLower, so 'User' and 'USER' both give 0, while any
                        // other text, including 'Group' or an empty string, gives 1.
                        if (statement.Kl("ownertype", pos).ToLower().Equals("user"))
                        {
                            writer.R(pos, 0);
                        }
                        else
                        {
                            writer.R(pos, 1);
                        }
                    }
                }
                // Called once after every entry is filled, and inside the try so that its
                // ProviderException is logged and wrapped like those from the loop.
                writer.G();
            }
            catch (ProviderException err)
            {
                SharePointConnectionBuilder.LogFluentAuthenticationFailure(statement, writer, err);
                throw new ActivityException(err);
            }

            // Outputs come from index 0 only. name falls back to an empty string when the writer
            // returns null; the other three are set as returned.
            statement.Kx("defaultlogin", writer.h(0));
            statement.Kx("description", writer.P(0));
            statement.Kx("name", writer.n(0) ?? "");
            statement.Kx("ownerlogin", writer.W(0));

            // Mirrors the input mapping: 0 is reported as User and any other value as Group.
            if (writer.M(0) == 0)
            {
                statement.Kx("ownertype", "User");
            }
            else
            {
                statement.Kx("ownertype", "Group");
            }

            // Bt runs after all outputs are set, and the details log follows it.
            statement.Bt();

            SharePointConnectionBuilder.LogFluentAuthenticationDetails(statement, writer);
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            string schema = "<mirorel:info desc='Adds groups to the SharePoint site.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + "<input name=name#               desc='The name of the role to be added.' required='true'/>"
                + "<input name=description#        desc='A description for the role.' />"
                + "<input name=ownerlogin#         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' />"
                + "<input name=ownertype#          desc='The type of owner. User or group.' />"
                + "<input name=defaultlogin# 	    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' />"
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<output name=description        desc='A description of the group.' />"
                + "<output name=name               desc='The name of the group.' />"
                + "<output name=ownerlogin         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' />"
                + "<output name=ownertype          desc='The type of owner. User or group.' />"
                + "<output name=defaultlogin 	    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' />"
                + "</mirorel:info>";
            return schema;
        }
    }
}

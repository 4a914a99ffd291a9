/*
 * Adds roles through a ConfigWriterFluent. Execute applies the connection settings, calls
 * writer.T() once, sets the name, description and permissions for each index below
 * statement.BS("name"), and then calls writer.X(). It sets no outputs and never calls Bt; after
 * success it only logs details. A ProviderException is logged and rethrown as ActivityException.
 */
namespace SharePointProvider
{
    internal class AddRoleAction : IOperation
    {
        /// <summary>
        /// Held as a field, but only used within Execute.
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
                // T() with no arguments runs once before the loop; T(i, value) inside the loop is
                // a separate overload that takes an index and the permissions value.
                writer.T();
                for (int i = 0; i < statement.BS("name"); i++)
                {

                    // description and permissions are set only for indexes within their own
                    // lengths, so a role beyond those lengths gets neither value.
                    if (statement.BS("name") > i)
                        writer.k(i, statement.Kl("name", i));

                    if (statement.BS("description") > i)
                        writer.W(i, statement.Kl("description", i));

                    // The permissions text passes through CamlHelpers.kQ before it reaches the
                    // writer.
                    if (statement.BS("permissions") > i)
                        writer.T(i, CamlHelpers.kQ(statement.Kl("permissions", i)));

                }
                // Called after every index is filled; a ProviderException here is caught together
                // with those from the loop.
                writer.X();
            }
            catch (ProviderException err)
            {
                SharePointConnectionBuilder.LogFluentAuthenticationFailure(statement, writer, err);
                throw new ActivityException(err);
            }

            SharePointConnectionBuilder.LogFluentAuthenticationDetails(statement, writer);
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            // name# is required, while description# and permissions# may have fewer entries
            // because of the guards in Execute.
            string schema = "<mirorel:info desc='Lists all the domains on a SharePoint site or the domains associated with a specified user.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + "<input name=name#               desc='The name of the role to be added.' required='true'/>"
                + "<input name=description#        desc='A description for the role.' />"
                + "<input name=permissions#        desc='A long representing the permissions for the role.' />"
               + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
               + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<output name=name 	            desc='The name of the role that was added.' />"
                + "<output name=description        desc='A description for the role.' />"
                + "<output name=permissions        desc='A long representing the permissions for the role.' />"
                + "</mirorel:info>";
            return schema;
        }
    }
}

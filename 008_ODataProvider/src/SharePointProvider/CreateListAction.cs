/*
 * Creates a list and then applies optional list properties one at a time through a ListClient
 * built with this object as its IListCallback. Execute applies the connection settings and calls
 * client.F with the list name, the description and a template number derived from the template
 * input. Then, for each of ten optional inputs, it calls client.k with the list name, a property
 * name and the input text. Details are logged after the create call and after each property call.
 * Any exception is logged and rethrown as ActivityException; otherwise result is set to true with
 * a success message.
 */
using System;



namespace SharePointProvider
{
    internal class CreateListAction : IOperation, IListCallback
    {
        /// <summary>
        /// Set in Execute; OnChunk reads it.
        /// </summary>
        ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            ListClient client = new ListClient(this);

            // WriteSyncConnectionSettings takes the ListClient, just as the other actions pass
            // their writers to the matching builder method.
            SharePointConnectionBuilder.WriteSyncConnectionSettings(statement, client);

            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                client.NY("UsePlatformHTTPClient=true");
            }

            // Read once and reused as the target of the create call and of every property call.
            string list = statement.BQ("list");
            try
            {
                // GetListTemplateId maps the template input, its result passes through
                // BoolParser.a, and the value is cast to int before it reaches F.
                client.F(list, statement.BQ("description"), (int)BoolParser.a(SharePointConnectionBuilder.GetListTemplateId(statement.BQ("template"))));


                // Logged once after creation, before any property is set.
                SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);

                // Every property block follows the same pattern: the input text goes to client.k
                // unchanged under a fixed property name, and details are logged right after. The
                // blocks run in a fixed order, and if one throws, the later ones are not attempted
                // even though the list already exists.
                if (!CamlHelpers.kn(statement.BQ("allowmultiresponses")))
                {
                    client.k(list, "AllowMultiResponses", statement.BQ("allowmultiresponses"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                // The schema offers NONE, LTR and RTL, and the text reaches client.k exactly as
                // read.
                if (!CamlHelpers.kn(statement.BQ("direction")))
                {
                    client.k(list, "Direction", statement.BQ("direction"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("enableassignedtoemail")))
                {
                    client.k(list, "EnableAssignedToEmail", statement.BQ("enableassignedtoemail"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                // The schema text says EnableAttachments does not apply to document libraries; the
                // call is made whenever kn is false for the input.
                if (!CamlHelpers.kn(statement.BQ("enableattachments")))
                {
                    client.k(list, "EnableAttachments", statement.BQ("enableattachments"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("enablemoderation")))
                {
                    client.k(list, "EnableModeration", statement.BQ("enablemoderation"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                // The remaining blocks repeat the pattern; to add a property, add one more guarded
                // k call followed by a details log.
                if (!CamlHelpers.kn(statement.BQ("enableversioning")))
                {
                    client.k(list, "EnableVersioning", statement.BQ("enableversioning"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("hidden")))
                {
                    client.k(list, "Hidden", statement.BQ("hidden"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("multipledatalist")))
                {
                    client.k(list, "MultipleDataList", statement.BQ("multipledatalist"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("ordered")))
                {
                    client.k(list, "Ordered", statement.BQ("ordered"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }
                if (!CamlHelpers.kn(statement.BQ("showuser")))
                {
                    client.k(list, "ShowUser", statement.BQ("showuser"));
                    SharePointConnectionBuilder.LogSyncAuthenticationDetails(statement, client);
                }

            }
            catch (Exception err)
            {
                SharePointConnectionBuilder.LogSyncAuthenticationFailure(statement, client, err);
                throw new ActivityException(err);
            }

            // Reached only when creation and every requested property call succeed.
            statement.Kx("result", "true");

            statement.Kd("Successfully created list " + statement.BQ("list"));
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            // template is required, defaults to GenericList and takes its allowed values from
            // SharePointConnectionBuilder.ListTemplateNames. The boolean inputs offer TRUE and
            // FALSE, and Execute passes them on as typed.
            string schema = "<mirorel:info desc='Creates a list on a SharePoint site.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + SharePointConnectionBuilder.ListInputDefinition
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<input name=template        desc='The name of the template to use for the list creation.' values='"
                + SharePointConnectionBuilder.ListTemplateNames
                + "' required='true' def='GenericList' />"
                + "<input name=description    	desc='The description of the list to add.' required='true'/>"
                + "<input name='allowmultiresponses'   desc='Set to True to allow multiple responses to the survey.' values='TRUE,FALSE' />"
                + "<input name='direction'             desc='A string that contains LTR if the reading order is left-to-right, RTL if it is right-to-left, or None.' values='NONE,LTR,RTL'/>"
                + "<input name='enableassignedtoemail' desc='Set to True to enable assigned-to e-mail for the issues list.' values='TRUE,FALSE'/>"
                + "<input name='enableattachments'     desc='Set to True to enable attachments to items in the list. Does not apply to document libraries.' values='TRUE,FALSE'/>"
                + "<input name='enablemoderation'      desc='Set to True to enable Content Approval for the list.' values='TRUE,FALSE'/>"
                + "<input name='enableversioning'      desc='Set to True to enable versioning for the list.' values='TRUE,FALSE'/>"
                + "<input name='hidden'                desc='Set to True to hide the list so that it does not appear on the Documents and Lists page, Quick Launch bar, Modify Site Content page, or Add Column page as an option for lookup fields.' values='TRUE,FALSE'/>"
                + "<input name='multipledatalist'      desc='Set to True to specify that the list in a Meeting Workspace site contains data for multiple meeting instances within the site. ' values='TRUE,FALSE'/>"
                + "<input name='ordered'               desc='Set to True to specify that the option to allow users to reorder items in the list is available on the Edit View page for the list.' values='TRUE,FALSE'/>"
                + "<input name='showuser'              desc='Set to True to specify that names of users are shown in the results of the survey.' values='TRUE,FALSE'/>"
                + "<output name=result        	desc='Boolean value indicating whether the operation was successful.' />"
                + "</mirorel:info>";
            return schema;
        }

        #region Not Implemented Methods

        public void OnOptionSet(string name, string value, string path, bool expires, string domain)
        {

        }

        public void OnListSet(string name, string value, string path, string expires, string domain)
        {
        }



        public void OnNumericOption(string mimeType, string fileName, string contentType, string fileId, int fileSize)
        {
        }

        public void OnIndexed(int id, string request)
        {

        }

        public void OnRowAdded(string name, int elementCount, int id, string list, string actionHeader, string host, string referer, int responseLength, string uri)
        {

        }

        public void OnNamed(string message, string stackTrace)
        {

        }

        public void OnFieldSet(string method, string scheme, string source, string uri)
        {
        }

        /// <summary>
        /// Passes the request bytes and the current handled[0] to FileUploadHelper.X and stores the
        /// return value in handled[0] for the caller.
        /// </summary>
        public void OnChunk(byte[] soapReq, string list, string id, string actionHeader, bool[] handled)
        {
            try
            {
                handled[0] = FileUploadHelper.X(this.statement, soapReq, handled[0]);
            }
            catch (Exception)
            {

            }

        }

        public void OnMessage(string url)
        {
        }

        #endregion

    }
}

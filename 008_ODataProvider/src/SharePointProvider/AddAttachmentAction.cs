/*
 * Adds a local file as an attachment to a list item and reports the attachment's URL. Execute
 * stores the statement, builds a ConfigWriterUtc around this instance and applies the connection
 * settings. It then passes the list, followed by the item id and file path, to the writer.
 * Afterwards it parses the writer's SOAPResponse and sets url, success and result before calling
 * Bt. OnChunk is the only callback with a body, and it reads the stored statement, so the field
 * must be set before any writer call. Describe returns the schema built by BuildDescription.
 */
using System;


namespace SharePointProvider
{
    internal class AddAttachmentAction : IOperation, ISoapCallback
    {
        /// <summary>
        /// Null until Execute runs; OnChunk depends on it.
        /// </summary>
        private ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            // The writer is given this instance, which ties the ISoapCallback members below to
            // this request.
            ConfigWriterUtc writer = new ConfigWriterUtc(this);

            SharePointConnectionBuilder.WriteUtcConnectionSettings(statement, writer);
            // When CamlHelpers.W() is true, CamlHelpers.dm runs on the statement and the writer
            // also receives UsePlatformHTTPClient=true.
            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                writer.um("UsePlatformHTTPClient=true");
            }

            // The HttpCookies value read from the writer is written back in name=value form unless
            // CamlHelpers.kn(cookies) is true.
            string cookies = writer.um("HttpCookies");
            if (!CamlHelpers.kn(cookies))
            {
                writer.um("HttpCookies=" + cookies);
            }

            // A null input becomes an empty string, and every backslash in the file path becomes a
            // forward slash, so dir\a.txt is passed as dir/a.txt.
            string list = statement.BQ("list") == null ? "" : statement.BQ("list");
            string itemid = statement.BQ("itemid") == null ? "" : statement.BQ("itemid");
            string file = statement.BQ("file") == null ? "" : statement.BQ("file").Replace("\\", "/");

            try
            {
                // The list goes in first, then the item id and file. Only ProviderException is
                // caught here; it is logged and rethrown as ActivityException, and other exception
                // types propagate as they are.
                writer.C(list);
                writer.M(itemid, file);
            }
            catch (ProviderException err)
            {
                SharePointConnectionBuilder.LogAuthenticationFailure(statement, writer, err);
                throw new ActivityException(err);
            }

            // Reached only after both writer calls return normally.
            SharePointConnectionBuilder.LogAuthenticationDetails(statement, writer);
            try
            {
                MetadataAdapter xmlDoc = new MetadataAdapter();
                xmlDoc.ExecuteCommand(writer.um("SOAPResponse"));
                xmlDoc.SetLocation("/soap:Envelope/soap:Body/AddAttachmentResponse/AddAttachmentResult/");
                string url = statement.BQ("siteurl");

                // The exception thrown here is caught by the handler below, so callers see it
                // inside the 'could not be retrieved' message, with 'URL is null or empty.' as the
                // detail.
                if (CamlHelpers.kn(url))
                {
                    throw ErrorFactory.D("SharePoint Exception", "URL is null or empty.", new object[0]);
                }

                // A slash is added only when missing, so 'site' and 'site/' both become 'site/'
                // before the parsed result is appended.
                if (!url.EndsWith("/"))
                {
                    url = url + "/";
                }
                this.statement.Kx("url", url + xmlDoc.GetDescription());
                this.statement.Kx("success", "True");
                this.statement.Kx("result", "True");
                this.statement.Bt();

            }
            catch (Exception ex)
            {
                // Every exception from parsing or URL building is logged and replaced, and only
                // the original message text is kept.
                SharePointConnectionBuilder.LogAuthenticationFailure(statement, writer, ex);
                throw ErrorFactory.D("SharePoint Exception", "The new attachment URL could not be retrieved: {0}", new object[] { ex.Message });
            }
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            string schema = BuildDescription();
            return schema;
        }

        /// <summary>
        /// Because this is virtual, an override here changes what Describe returns.
        /// </summary>
        protected internal virtual string BuildDescription()
        {
            string schema = "<mirorel:info desc='Add an attachment to a SharePoint list item.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + SharePointConnectionBuilder.ListInputDefinition
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<input name=file          desc='The path of the local file to be added.'/>"
                + "<input name=itemid        desc='The id of the item in the list to list attachments for.' required='true' />"
                + "<output name=url          desc='The url of the attachment.'/>"
                + "<output name=result       desc='Whether or not the request succeeded.'/>"
                + "</mirorel:info>";
            return schema;
        }


        /// <summary>
        /// Returns an empty string.
        /// </summary>
        protected internal virtual string GetSummary()
        {
            string summary = "";
            return summary;
        }

        #region Not Implemented Methods

        public void OnStatus(string valOf)
        {
        }

        public void OnCount(int attribIndex, string attribName)
        {
        }

        public void OnResponse(int childIndex, string attribName, string attribOp, string attribValue)
        {
        }

        /// <summary>
        /// The request bytes and the current handled[0] go to FileUploadHelper.X, whose return
        /// value replaces handled[0]; the one-element array carries the flag back to the caller.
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


        public void OnFinish(string url)
        {
        }
        
        #endregion
    }
}

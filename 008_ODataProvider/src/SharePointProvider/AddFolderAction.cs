/*
 * Adds a folder to a document library. Execute builds a ConfigWriter with this instance as its
 * IFileCallback and applies connection settings from the statement. It then selects the library
 * and passes the folder name to the writer. An exception from either writer call is logged and
 * rethrown as ActivityException. Otherwise details are logged, result is set to true and a success
 * message naming the library is recorded. OnChunk forwards request bytes to FileUploadHelper.X
 * using the stored statement; the other callbacks are empty.
 */
using System;


namespace SharePointProvider
{
    internal class AddFolderAction : IOperation, IFileCallback
    {
        /// <summary>
        /// Kept for OnChunk, which has no statement parameter of its own.
        /// </summary>
        private ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            ConfigWriter writer = new ConfigWriter(this);

            SharePointConnectionBuilder.WriteConnectionSettings(statement, writer);

            // Declared outside the try but assigned and used only inside it.
            string fileName;
            // When CamlHelpers.W() is true, CamlHelpers.dm runs on the statement and the writer
            // receives UsePlatformHTTPClient=true.
            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                writer.Df("UsePlatformHTTPClient=true");
            }

            try
            {
                // X must take the library before Du takes the folder name; the name is passed
                // exactly as read from the statement.
                writer.X(statement.BQ("library"));

                fileName = statement.BQ("name");
                writer.Du(fileName);
            }
            catch (Exception ex)
            {
                SharePointConnectionBuilder.LogBasicAuthenticationFailure(statement, writer, ex);
                throw new ActivityException(ex);
            }
            // Runs only after both writer calls return without an exception.
            SharePointConnectionBuilder.LogBasicAuthenticationDetails(statement, writer);
            statement.Kx("result", "true");

            // The message reuses the library input, not the folder name.
            statement.Kd("Successfully added the folder to document library " + statement.BQ("library"));
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            // The required name input is the folder's name; timeout defaults to 60 seconds, and
            // zero means no timeout.
            string schema = "<mirorel:info desc='Adds a folder to a document library on a SharePoint site.'>"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + SharePointConnectionBuilder.LibraryInputDefinition
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<input name=name			desc='Name of the folder that the document is being added to.' req='true'/>"
                + "<output name=result  desc='Boolean value indicating whether the operation was successful.' />"
                + "</mirorel:info>";
            return schema;
        }

        #region Not Implemented Methods

        public void OnInfo(int dataIndex, string data)
        {

        }

        public void OnWarning(int dataIndex, string data)
        {
        }

        public void OnFileStarted(string url, string mimeType, string fileName, string contentType, string fileId, string filePath, string fileStamp, bool fileHidden)
        {

        }


        public void OnTransfer(string name, string value, string path, long expires, string domain, string scheme)
        {
        }

        public void OnCode(int id)
        {

        }

        public void OnItemInfo(int headerIndex, string headerValue)
        {

        }

        /// <summary>
        /// Hands the request bytes and the current handled[0] to FileUploadHelper.X and stores its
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

        public void OnCount(int responseLength)
        {
        }

        public void OnBlock(int dataIndex, long dataBytes, int seqNum, byte[] buf)
        {

        }


        #endregion
    }
}

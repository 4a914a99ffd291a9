/*
 * Adds a local file to a document library. Execute builds a ConfigWriter with this object as its
 * IFileCallback, applies the connection settings and selects the library. It then passes the file
 * path, followed by the target name and comment, to the writer. When no name is given, Execute
 * takes one from the FileService stored on the statement under file.service. Failures in the
 * library step and in the upload step are logged and rethrown as ActivityException. On success,
 * result is set to true and a message naming the library is recorded. OnChunk forwards request
 * bytes to FileUploadHelper.X with the stored statement; the other callbacks are empty.
 */
using System;
using System.IO;

namespace SharePointProvider
{
    internal class AddDocumentAction : IOperation, IFileCallback
    {
        /// <summary>
        /// Set by Execute so that OnChunk can pass it to FileUploadHelper.X.
        /// </summary>
        private ListQueryStatement statement;

        public void Execute(ListQueryStatement statement)
        {
            this.statement = statement;
            ConfigWriter writer = new ConfigWriter(this);

            SharePointConnectionBuilder.WriteConnectionSettings(statement, writer);

            // When CamlHelpers.W() is true, CamlHelpers.dm runs on the statement and the writer
            // receives UsePlatformHTTPClient=true.
            if (CamlHelpers.W())
            {
                CamlHelpers.dm(statement, null);
                writer.Df("UsePlatformHTTPClient=true");
            }

            try
            {
                // The library is handed to the writer before the file input is checked, so a
                // failure here is reported even if file is also missing. Every exception type is
                // caught, logged with LogBasicAuthenticationFailure and wrapped in
                // ActivityException.
                writer.X(statement.BQ("library"));
            }
            catch (Exception ex)
            {
                SharePointConnectionBuilder.LogBasicAuthenticationFailure(statement, writer, ex);
                throw new ActivityException(ex);
            }

            string filePath = statement.BQ("file");
            string fileName = statement.BQ("name");
            string comment = statement.BQ("comment");

            // The file check comes before the name fallback, so a bad path fails without touching
            // the FileService.
            if (CamlHelpers.kn(filePath))
            {
                throw ErrorFactory.D("SharePoint Exception", "The local filename is invalid.", new object[0]);
            }

            // When CamlHelpers.kn(fileName) is true, the name comes from the FileService stored on
            // the statement. An IOException from that lookup is wrapped in ActivityException
            // directly, without the authentication log.
            if (CamlHelpers.kn(fileName))
            {
                FileService fileService;
                fileService = (FileService)statement.Bp("file.service");
                try
                {
                    fileName = fileService.mN(filePath);
                }
                catch (IOException ioEx)
                {
                    throw new ActivityException(ioEx);
                }
            }
            try
            {
                // G takes the path before P takes the name and comment. Details are logged and
                // result is set to true only when both return normally.
                writer.G(filePath);
                writer.P(fileName, comment);
                SharePointConnectionBuilder.LogBasicAuthenticationDetails(statement, writer);
                statement.Kx("result", "true");

                // The message names the library input, read again from the statement.
                statement.Kd("Successfully added the document to document library " + statement.BQ("library"));
            }
            catch (Exception ex)
            {
                SharePointConnectionBuilder.LogBasicAuthenticationFailure(statement, writer, ex);
                throw new ActivityException(ex);
            }
        }

        /// <summary>
        /// Gives the schema
        /// </summary>
        public string Describe()
        {
            // name is not marked required because Execute has a fallback for it; comment defaults
            // to an empty string.
            string schema = "<mirorel:info description='Adds a document to the specified document library.' >"
                + RequestTemplates.k(SharePointConnectionBuilder.ProviderShortName)
                + SharePointConnectionBuilder.AllInputDefinitions
                + SharePointConnectionBuilder.LibraryInputDefinition
                + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
                + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
                + "<input name=file           desc='The path of the file to be added.' req='true'/>"
                + "<input name=name           desc='The name assigned to the new file.' />"
                + "<input name=comment           desc='The comment of the new file.' default=''/>"
                + "<output name=result        desc='Boolean value indicating whether the operation was successful.' />"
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
        /// Passes the request bytes and the current handled[0] to FileUploadHelper.X and writes its
        /// return value back into the one-element array, which the caller reads as the flag.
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

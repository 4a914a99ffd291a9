/*
 * Downloads a document from a SharePoint list to a local file. Execute keeps the arguments for the
 * certificate callback and wraps this object in an IOptionWriterPublic. It applies the public
 * connection options and refuses to run when StringHelper.IsGoogleAppEngine() is true. It then
 * passes the local and remote paths to the writer. Diagnostics are logged on both the success path
 * and the failure path. Failures are rethrown as ClientException. Of the writer callbacks, only
 * WritePacked does any work.
 */
using System;

namespace ODataProvider
{
    internal class DownloadItemAction : ConnectionCommandBase, IJsonStringWriter
    {
        private CommandArguments context;

        public void Execute(CommandArguments args)
        {
            // Assigned first so that WritePacked can consult the sslcert settings when a
            // certificate arrives during the download.
            context = args;
            IOptionWriterPublic writer = new IOptionWriterPublic((IJsonStringWriter)this);
            SharePointConnectionBuilder.WriteOptionsPublic(args, writer);

            // The check comes after the options are written but before any path variable is read.
            // On that platform the command ends with a SharePoint Exception error, and neither
            // result nor message is pushed.
            if (StringHelper.IsGoogleAppEngine())
            {
                throw ErrorMessages.CreateError("SharePoint Exception", "This operation is not supported in the GAE platform.", new object[0]);
            }

            // Neither path is checked for emptiness here; the variable values go to the writer as
            // they are.
            string localFile = args.GetVariable("localfile");
            string remoteFile = args.GetVariable("remotefile");

            try
            {
                writer.Z(localFile);
                writer.Py(remoteFile);
                // Diagnostics are logged before result is set. If logging itself throws, the catch
                // logs again with that exception and wraps it.
                SharePointConnectionBuilder.LogDiagnostics(args, writer);

                args.SetProperty("result", "true");
                args.PushResultWithMessage("Successfully download the document", null);
            }
            catch (Exception e)
            {
                SharePointConnectionBuilder.LogDiagnosticsWithException(args, writer, e);
                throw new ClientException(e);
            }
        }

        public string GetDefinition()
        {
            string str = "<mirorel:info description='Downloads a document from the specified list.' >" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=localfile      desc='The path of the file to be saved.' req='true'/><input name=remotefile     desc='The path of the file in the server.' req='true' /><output name=result        desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
            return str;
        }

        public void WriteString(string text)
        {
        }
        public void WriteNumbered(int number, string text)
        {
        }
        public void WriteTriple(int column, string first, string second, string third)
        {
        }
        /// <summary>
        /// Certificate hook; the sslcert input decides, and a thrown exception rejects the
        /// certificate.
        /// </summary>
        public void WritePacked(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                // Only index 0 of accept is read or written; the caller sees the verdict through
                // that slot.
                accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
            }
            catch (Exception)
            {
                accept[0] = false;
            }
        }
        public void WriteTail(string text)
        {
        }
    }
}

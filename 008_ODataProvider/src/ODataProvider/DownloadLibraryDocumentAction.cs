/*
 * Downloads one document from a SharePoint document library to a local path. Execute stores the
 * arguments for the certificate callback and builds a DocumentBatch that calls back into this
 * object. It applies the base options and rejects the request when
 * StringHelper.IsGoogleAppEngine() is true. It then derives the item location from siteurl,
 * library and remotefile and checks it before any request. The location parts and the local path
 * go to the batch in a fixed order. Diagnostics are logged on success, and on failure together
 * with the exception. Only WriteFlagged among the callbacks does anything.
 */
using System;

namespace ODataProvider
{
    internal class DownloadLibraryDocumentAction : ConnectionCommandBase, IJsonFieldWriter
    {
        private CommandArguments context;

        public void Execute(CommandArguments args)
        {
            // Must be set before the batch runs, because WriteFlagged reads it for every
            // certificate the server presents.
            context = args;
            DocumentBatch batch = new DocumentBatch((IJsonFieldWriter)this);
            SharePointConnectionBuilder.WriteBaseOptions(args, batch);

            // On this platform the command stops with a SharePoint Exception error before any
            // variable is read, so nothing is downloaded or pushed.
            if (StringHelper.IsGoogleAppEngine())
            {
                throw ErrorMessages.CreateError("SharePoint Exception", "This operation is not supported in the GAE platform.", new object[0]);
            }

            // localfile is read but not validated; an empty value is still passed to the batch.
            string localFilePath = args.GetVariable("localfile");
            DocumentLocation location = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteurl"), args.GetVariable("library"), args.GetVariable("remotefile"));
            // Only the location's a value is checked. If it is null or empty, a SharePoint
            // Exception error stating that the remote file must be specified is thrown outside the
            // try block, so it is not wrapped in ClientException and no diagnostics are logged.
            if (StringHelper.IsNullOrEmpty(location.a))
            {
                throw ErrorMessages.CreateError("SharePoint Exception", "The remote file must be specified.", new object[0]);
            }

            try
            {
                batch.Js(location.q);
                batch.s(location.I);
                batch.N(localFilePath);
                batch.JZ(location.a);
                SharePointConnectionBuilder.LogDiagnosticsBase(args, batch);

                // result becomes "true" only when all batch calls and the diagnostic logging have
                // returned normally.
                args.SetProperty("result", "true");
                args.PushResultWithMessage("Successfully download the document from document library " + args.GetVariable("library"), null);
            }
            catch (Exception e)
            {
                // Diagnostics are logged with the exception before it is wrapped, so the log
                // reflects the state of the failed batch.
                SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, batch, e);
                throw new ClientException(e);
            }
        }

        public string GetDefinition()
        {
            string str = "<mirorel:info description='Downloads a document from the specified document library.' >" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=localfile      desc='The path of the file to be saved.' req='true'/><input name=remotefile     desc='The path of the file in the server.' req='true' /><output name=result        desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
            return str;
        }

        public void WriteOpen(int level, string name)
        {
        }
        public void WriteClose(int level, string name)
        {
        }
        public void WriteField(string first, string second, string third, string fourth, string fifth,
                    string sixth, string seventh, bool flag)
        {
        }
        public void WriteQuery(string first, string second, string third, long size, string fifth, string sixth)
        {
        }
        public void SetIndent(int indent)
        {
        }
        public void WriteNamed(int level, string name)
        {
        }
        /// <summary>
        /// Server certificate check driven by the sslcert input; errors reject the certificate.
        /// </summary>
        public void WriteFlagged(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                // The slot accept[0] starts with the incoming verdict and is overwritten with
                // CertificateFilter's answer.
                accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
            }
            catch (Exception)
            {
                accept[0] = false;
            }
        }
        public void WriteLabel(string label)
        {
        }
        public void WriteLevel(int level)
        {
        }
        public void WriteSized(int index, long offset, int length, byte[] data)
        {
        }
    }
}

/*
 * Removes the checkout lock from a document in a SharePoint document library and reports success
 * through the command arguments. Execute stores the arguments in a field and builds a
 * DocumentBatch that calls back into this object. It applies the base connection options and
 * passes three parts of the item location to the batch. Most writer callbacks are empty.
 * WriteFlagged is the one that acts: it reads the stored arguments to decide on the server
 * certificate. GetDefinition returns the XML description of the inputs and outputs.
 */
using System;

namespace ODataProvider
{
    internal class DiscardCheckoutAction : ConnectionCommandBase, IJsonFieldWriter
    {
        private CommandArguments context;

        public void Execute(CommandArguments args)
        {
            // context must be assigned before any batch call, because WriteFlagged reads it
            // whenever a certificate check happens during the request.
            context = args;
            DocumentBatch batch = new DocumentBatch((IJsonFieldWriter)this);
            SharePointConnectionBuilder.WriteBaseOptions(args, batch);

            // When StringHelper.IsGoogleAppEngine() is true, the certificate filter is applied
            // with a null second argument and the batch gets the UsePlatformHTTPClient=true
            // option.
            if (StringHelper.IsGoogleAppEngine())
            {
                StringHelper.ApplyCertificateFilter(args, null);
                batch.JP("UsePlatformHTTPClient=true");
            }
            // The location is built outside the try block, so an exception thrown while creating
            // it reaches the caller without being wrapped in ClientException.
            DocumentLocation location = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteURL"), args.GetVariable("library"), args.GetVariable("remotefile"));
            try
            {
                batch.Js(location.q);
                batch.s(location.I);
                batch.Ja(location.a);
                // result is set to "true" only after all three batch calls return. Any exception
                // skips this, and no message is pushed.
                args.SetProperty("result", "true");
                args.PushResultWithMessage("Successfully discard check out the document in document library " + args.GetVariable("library"), null);
            }
            catch (Exception e)
            {
                throw new ClientException(e);
            }
        }

        public string GetDefinition()
        {
            string str = "<mirorel:info description='Removes the checkout lock on the document of the specified document library.' >" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=remotefile           desc='The path of the file in server.' req='true'/><output name=result        desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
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
        /// Lets the configured sslcert input decide whether the server certificate is accepted;
        /// exceptions are swallowed and the certificate is rejected.
        /// </summary>
        public void WriteFlagged(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                // The one-element array carries the decision both ways: the incoming accept[0] is
                // passed to CertificateFilter, and the returned verdict is written back into the
                // same slot.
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

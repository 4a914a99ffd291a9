/*
 * Checks out one document from a document library. Execute stores its arguments in the context
 * field, builds a DocumentBatch with this object as its IJsonFieldWriter, and resolves an item
 * location from siteURL, library and remotefile. It then runs three batch calls on that location
 * and reports success. WriteFlagged reads the stored context when a certificate has to be judged,
 * and every other writer callback is empty.
 */
using System;
using System.Data.Common;
using System.Xml.Schema;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;

namespace ODataProvider
{
    class CheckOutDocument:ConnectionCommandBase, IJsonFieldWriter{
/// <summary>
/// Overwritten at the start of each Execute call and read by WriteFlagged, so it always holds the
/// arguments from the most recent Execute.
/// </summary>
private CommandArguments context;
        public void Execute(CommandArguments args)
        {
            context = args;
            // The batch receives this command as its writer, so the context assignment above has
            // to come first for WriteFlagged to see the current arguments.
            DocumentBatch batch = new DocumentBatch(this);
            SharePointConnectionBuilder.WriteBaseOptions(args, batch);

            // When StringHelper.IsGoogleAppEngine() is true, the batch is switched to the platform HTTP client
            // before any request is made.
            bool onPlatform = StringHelper.IsGoogleAppEngine();
            if (onPlatform)
            {
                // The second argument is null here, and the filter is applied before the platform
                // client option is written to the batch.
                StringHelper.ApplyCertificateFilter(args, null);
                batch.JP("UsePlatformHTTPClient=true");
            }

            DocumentLocation location = SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteURL"), args.GetVariable("library"), args.GetVariable("remotefile"));

            // Only the batch calls and the result reporting sit inside this try. Failures in
            // option setup or location creation propagate without being wrapped.
            try{
                // The calls run in the order Js, s, Ju, and result is set to true only if none of
                // them throws.
                batch.Js(location.q);
                batch.s(location.I);

                batch.Ju(location.a);
                args.SetProperty("result", "true");
                args.PushResultWithMessage("Successfully check outs the document from document library " + args.GetVariable("library"), null);
            } catch (Exception ex) {
                // Any exception from the block, including one from PushResultWithMessage, leaves
                // as a ClientException that wraps the original.
                throw new ClientException(ex);
            }
        }

        public string GetDescription()
        {
            // Timeout defaults to 60 seconds, with 0 meaning none, and sslcert defaults to
            // TRUSTED. Of the inputs written literally here, only remotefile is marked req='true'.
            return "<mirorel:info description='Checks out a document from the specified document library.' >" + 
                   DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) +
                   SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema +
                   "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
                   "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + 
                   "<input name=remotefile           desc='The path of the file in server.' req='true'/>" + 
                   "<output name=result        desc='Boolean value indicating whether the operation was successful.' />" + 
                   "</mirorel:info>";
        }

        /// <summary>
        /// Of the IJsonFieldWriter members, only WriteFlagged has a body in this command. The
        /// others, starting here, do nothing.
        /// </summary>
        public void WriteOpen(int depth, string name)
        {}

        public void WriteClose(int depth, string name)
        {}

        public void WriteField(string name, string value, string dataType, string format, string prefix, string suffix, string ns, bool flag)
        {}

        public void WriteQuery(string name, string value, string dataType, long length, string format, string ns)
        {}

        public void SetIndent(int indent)
        {}

        public void WriteNamed(int kind, string name)
        {}

        /// <summary>
        /// accept[0] carries the current decision in and the final decision out. If
        /// CertificateFilter.AcceptsCertificate throws, the exception is swallowed and accept[0] is set to false so
        /// the certificate is rejected.
        /// </summary>
        public void WriteFlagged(byte[] certificate, string name, string description, string detail, bool[] accept)
        {
            try {
                // The name, description and detail arguments are ignored. For example, if
                // accept[0] arrives true and the filter returns false, the certificate is
                // rejected.
                accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
            } catch (Exception ex) {
                accept[0] = false;
            }
        }

        public void WriteLabel(string label)
        {}

        public void WriteLevel(int level)
        {}

        public void WriteSized(int kind, long size, int count, byte[] data)
        {}
    }
}

/*
 * Copies a document from one library to another, optionally under a new name, and can return the
 * copied item's fields and ID. Execute stores its arguments for WriteFlagged, builds a
 * DocumentBatch with this object as its writer, and throws before any request when
 * StringHelper.IsGoogleAppEngine() is true. It then resolves source and target item locations on
 * the same site. When their trimmed q paths differ, it routes the copy through a uniquely named
 * temporary file that is removed in a finally block; when they match, it uses a single batch.X
 * call. Failures inside the main try leave as ClientException after diagnostics are logged.
 */
using System;
using System.Data.Common;
using System.Xml.Schema;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;

namespace ODataProvider
{
    class CopyDocument:ConnectionCommandBase, IJsonFieldWriter{
        /// <summary>
        /// Written by Execute and read by WriteFlagged and by the RunRequest call in the ReturnID
        /// branch.
        /// </summary>
        CommandArguments context;
        public void Execute(CommandArguments args)
        {
            this.context = args;
            DocumentBatch batch = new DocumentBatch(this);
            SharePointConnectionBuilder.WriteBaseOptions(args, batch);
            // Refused up front when StringHelper.IsGoogleAppEngine() is true, before any request is sent.
            if (StringHelper.IsGoogleAppEngine())
                throw ErrorMessages.CreateError("SharePointException", "This operation is not supported in the GAE platform.", new object[0]);
            try
            {
                // Source and target share this one site URL and differ only in library and file
                // name.
                var siteUrl = args.GetVariable("siteurl");
                var file_name = args.GetVariable("documentname");
                // If newdocumentname is null or empty, the copy keeps the source
                // document's name.
                var new_file_name = StringHelper.IsNullOrEmpty(args.GetVariable("newdocumentname")) ? file_name : args.GetVariable("newdocumentname");

                var source = SharePointConnectionBuilder.CreateItemLocation(siteUrl, args.GetVariable("library"), file_name);
                var target = SharePointConnectionBuilder.CreateItemLocation(siteUrl, args.GetVariable("newlibrary"), new_file_name);

                // The untrimmed source path is kept because the ID lookup further down builds its
                // location from it, not from the trimmed q.
                var source_base_path = source.q;
                var target_base_path = target.q;

                // At most one trailing slash is dropped, so "a/b/" becomes "a/b" while "a/b//"
                // becomes "a/b/". This lets the comparison below treat paths with and without a
                // final slash as equal.
                source.q = source_base_path.EndsWith("/") ? TextHelper.Substring(source_base_path, 0, source_base_path.Length - 1) : source_base_path;
                target.q = target_base_path.EndsWith("/") ? TextHelper.Substring(target_base_path, 0, target_base_path.Length - 1) : target_base_path;

                // The source location is applied to the batch before the branch, so both copy
                // paths start from it.
                batch.Js(source.q);
                batch.s(source.I);

                // The comparison ignores case. Differing paths go through the temp file, while
                // matching ones take the single batch.X call in the else branch.
                if (!StringHelper.EqualsIgnoreCase(source.q, target.q))
                {
                    // A new Guid on each call gives every copy its own file name in the system
                    // temp directory.
                    string temp_file = StringHelper.N(GetCurrentTempDirectory(), "EvdeFen.Temp" + Guid.NewGuid().ToString() + ".bak");
                    try
                    {
                        // The order is: set the temp file, run JZ on the source, apply the target
                        // location, then run JT on the target.
                        batch.N(temp_file);
                        batch.JZ(source.a);
                        batch.Js(target.q);
                        batch.s(target.I);
                        batch.JT(target.a);
                    }
                    catch (Exception ex)
                    {
                        // The ClientException thrown here is caught again by the outer handler,
                        // which logs diagnostics and wraps it once more.
                        SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, batch, ex);
                        throw new ClientException(ex);
                    }
                    finally
                    {
                        // This runs on success and on failure alike. m is called on the temp file
                        // only when F returns true.
                        PathInfo file = new PathInfo(temp_file);
                        if (file.F()) file.m();
                    }
                }
                else
                    batch.X(source.a, target.I, target.a);

                // Logged once after the copy and before the optional ReturnID work.
                SharePointConnectionBuilder.LogDiagnosticsBase(args, batch);

                args.SetProperty("result", "true");

                // Both checks must pass: ReturnID must be non-empty and must equal "true" by
                // StringHelper.EqualsIgnoreCase. Otherwise no item fields or ID are returned.
                if (!StringHelper.IsNullOrEmpty(args.GetVariable("ReturnID")) && StringHelper.EqualsIgnoreCase(args.GetVariable("ReturnID"), "true"))
                {
                    // The stored context is the same args object. The request is built from the
                    // value batch.JP returns for "TransferredData".
                    BuilderState parser = SharePointConnectionBuilder.RunRequest(context, batch.JP("TransferredData"));
                    string[] dataKeys = parser.GetNames();
                    foreach (string key in dataKeys)
                    {
                        // For example, a key of Document_Name yields both a FileRef property and a
                        // Document_Name property with the same value.
                        if (StringHelper.EqualsIgnoreCase("document_name", key))
                        {
                            args.SetProperty("FileRef", parser.GetValue(key));
                        }
                        args.SetProperty(key, parser.GetValue(key));

                    }
                    //Get the ID value.
                    try
                    {
                        // The location uses the untrimmed source path, the newlist variable rather
                        // than newlibrary, and the possibly renamed file name.
                        var listLocation = SharePointConnectionBuilder.CreateItemLocation(source_base_path, args.GetVariable("newlist"), new_file_name);
                        batch.s(listLocation.I);
                        batch.sr(listLocation.a);
                        // The XPath takes the ows_ID attribute of the first z:row in the
                        // GetListItems SOAP response.
                        args.SetProperty("ID", batch.sJ("/soap:Envelope/soap:Body/GetListItemsResponse/GetListItemsResult/listitems/rs:data/z:row[1]/@ows_ID"));
                    }
                    catch (Exception ex)
                    {
                        // A failed lookup leaves ID as an empty string and does not fail the copy,
                        // so result stays true.
                        args.SetProperty("ID", "");
                        SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, batch, ex);
                    }
                    SharePointConnectionBuilder.LogDiagnosticsBase(args, batch);
                }

                args.PushResultWithMessage("Successfully copied the document from document library " + args.GetVariable("library") + " to new document library " + args.GetVariable("newlibrary"), null);
            }
            catch (Exception ex)
            {
                SharePointConnectionBuilder.LogDiagnosticsBaseWithException(args, batch, ex);
                throw new ClientException(ex);
            }
        }
        private static string GetCurrentTempDirectory()
        {
            return System.IO.Path.GetTempPath();
        }

        public string GetDescription()
        {
            // DocumentName and NewLibrary carry required='true'. NewDocumentName may be blank,
            // which matches the fallback to DocumentName in Execute.
            return "<mirorel:info description='Downloads a document from the specified document library.' >" +
                   DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) +
                   SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.LibraryInputSchema +
                   "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
                   "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" +
                   "<input name='DocumentName'       description='The name of the document in the Documnet Library to be copied.'  required='true' />" + 
                   "<input name='NewLibrary'         description='The name of the document library the document is being copied to.' required='true' />" + 
                   "<input name='NewDocumentName'    description='The new name of the document once it has been copied. If left blank, this will be the same as the DocumentName.' />" + 
                   "<input name='ReturnID'           desc='TBD' />" + 
                   "<output name=result        desc='Boolean value indicating whether the operation was successful.' />" + 
                   "</mirorel:info>";
        }

        /// <summary>
        /// As in the check-out command, every writer callback except WriteFlagged has an empty
        /// body.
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
        /// As in the check-out command, any exception from CertificateFilter.AcceptsCertificate is swallowed, and
        /// accept[0] is set to false so the certificate is rejected.
        /// </summary>
        public void WriteFlagged(byte[] certificate, string name, string description, string detail, bool[] accept)
        {
            // The name, description and detail arguments are ignored. Only the certificate bytes
            // and the incoming accept[0] reach the filter.
            try { accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]); }
            catch (Exception ex) { accept[0] = false; }
        }

        public void WriteLabel(string label)
        {}

        public void WriteLevel(int level)
        {}

        public void WriteSized(int kind, long size, int count, byte[] data)
        {}
    }

}

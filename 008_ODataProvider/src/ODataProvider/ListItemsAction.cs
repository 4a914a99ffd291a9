/*
 * Fetches one list item by ID and pushes its fields as output properties. Execute configures an
 * IOptionWriterPublic and calls X with the list. It then sets the included fields, a CAML query on
 * ID and an optional subfolder, and calls G. Afterwards it runs a nested loop over the writer's
 * results, copying each field into a property named without any "ows_" prefix and deriving
 * isfolder from ContentType. At most one result is pushed, and its message is the file name
 * captured by WriteTriple.
 */
using System;
using System.Collections.Generic;
using System.Security;

namespace ODataProvider
{
    internal class ListItemsAction : ConnectionCommandBase, IJsonStringWriter
    {
        private string uniqueId = "";
        private string fileName = "";
        private string lastValue = "";
        private string author = "";
        private string modified = "";
        private string encodedUrl = "";
        /// <summary>
        /// Assigned at the start of Execute, because WritePacked reads it during any certificate
        /// check.
        /// </summary>
        protected internal CommandArguments context;
        private IOptionWriterPublic writer;

        public void Execute(CommandArguments args)
        {
            this.context = args;
            writer = new IOptionWriterPublic((IJsonStringWriter)this);
            SharePointConnectionBuilder.WriteOptionsPublic(args, writer);


            if (StringHelper.IsGoogleAppEngine())
            {
                StringHelper.ApplyCertificateFilter(args, null);
                writer.Pe("UsePlatformHTTPClient=true");
            }

            try
            {
                writer.X(args.GetVariable("list"));
            }
            catch (BatchException e)
            {
                SharePointConnectionBuilder.LogDiagnosticsWithException(args, writer, e);
                throw new ClientException(e);
            }

            // A missing fields variable becomes "", and "*" sends an empty IncludedFields list.
            // Any other value is followed by a fixed set of internal fields; for example, "Title"
            // produces "IncludedFields=Title,Author,Modified,...".
            string fields = StringHelper.IfEmpty(args.GetVariable("fields"), "");
            if (fields.Equals("*"))
            {
                writer.Pe("IncludedFields=");
            }
            else
            {
                writer.Pe("IncludedFields=" + fields + ",Author,Modified,EncodedAbsUrl,FileSizeDisplay,_CheckinComment,CheckedOutTitle,CheckoutUser,ContentType,_CheckinComment,_ModerationComments,_ModerationStatus,_SourceUrl,Author,BaseName,CheckedOutTitle,CheckedOutUserId,CheckoutUser,ContentType,ContentTypeId,Created,Created_x0020_By,Created_x0020_Date,DocIcon,Edit,Editor,EncodedAbsUrl,File_x0020_Size,File_x0020_Type,FileDirRef,FileLeafRef,FileRef,FileSizeDisplay,FSObjType,GUID,HTML_x0020_File_x0020_Type,ID,IsCheckedoutToLocal,Last_x0020_Modified,LinkCheckedOutTitle,LinkFilename,Modified,Modified_x0020_By,ServerUrl,TemplateUrl,Title,UniqueId,VirusStatus,xd_ProgID,xd_Signature");
            }

            // itemid is escaped with SecurityElement.Escape so that characters such as < or &
            // cannot break the XML. For example, "5" yields <Value Type="Counter">5</Value>.
            writer.Ph("<Query><Where><Eq><FieldRef Name=\"ID\" /><Value Type=\"Counter\">" + SecurityElement.Escape(args
                    .GetVariable("itemid")) + "</Value></Eq></Where></Query>");

            // The Subfolder option is sent only when the variable is non-empty.
            if (!StringHelper.IsNullOrEmpty(args.GetVariable("subfolder")))
            {
                writer.Pe("Subfolder=" + args.GetVariable("subfolder"));
            }

            try
            {
                writer.G();
                SharePointConnectionBuilder.LogDiagnostics(args, writer);
                // Properties are set and a result is pushed only when writer.q() is positive.
                // Otherwise the command ends without any output.
                if (writer.q() > 0)
                {
                    for (int i = 0; i < writer.q(); i++)
                    {
                        for (int j = 0; j < writer.i(i); j++)
                        {
                            writer.m(i, j);
                            String name = writer.e(i);

                            if (name.StartsWith("ows_"))
                            {
                                // For example, the field "ows_Title" is stored as the property
                                // "Title".
                                name = name.Substring(4);
                            }

                            args.SetProperty(name, writer.N(i));

                            if (name.ToLower().Equals("contenttype"))
                            {
                                // isfolder is "True" when the ContentType value, lowercased,
                                // equals "folder", and "False" otherwise.
                                args.SetProperty("isfolder", "" + writer.N(i).ToLower().Equals("folder"));
                            }
                        }
                    }

                    // The message is fileName, which holds whatever WriteTriple last stored, or ""
                    // if WriteTriple was never called.
                    this.context.PushResultWithMessage(this.fileName, null);
                }
            }
            catch (BatchException e)
            {
                SharePointConnectionBuilder.LogDiagnosticsWithException(args, writer, e);
                throw new ClientException(e);
            }
        }

        public string GetDefinition()
        {
            string str = "<mirorel:info desc='Lists all the items of a list on a SharePoint site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + SharePointConnectionBuilder.ListInputSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=itemid\t\t\tdesc='The ID of the item in the list. This can be obtained by a previous call to the &apos;ListItems&apos; operation.' required='true' /><input name=fields\t\t  desc='Comma separated list of item fields to retrieve in addition to internal fields. Note that these item fields are case sensitive. Use \"*\" to list all available fields.' default='Title,Created,ID' /><input name=subfolder   desc='The subfolder url of the specified list. This must contain the path to the folder which will include the List value. For instance \"/Lists/List1/SubFolder1\". Default \"*\" means get all.' default='*'/><output name=isfolder   desc='Tells if the item is a folder.' /><output name=*          desc='Additional output varies by list and fields requested.' /></mirorel:info>";
            return str;
        }

        public void WriteString(string text)
        {
        }
        public void WriteNumbered(int number, string text)
        {
        }
        /// <summary>
        /// The incoming arguments are stored first, and then uniqueId is replaced by the
        /// ows_UniqueId attribute read through the writer.
        /// </summary>
        public void WriteTriple(int col, string uniqueid, string filename, string value)
        {
            uniqueId = uniqueid;
            fileName = filename;
            lastValue = value;

            uniqueId = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute("ows_UniqueId"));
            modified = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute("ows_Modified"));
            author = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute("ows_Author"));
            encodedUrl = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute("ows_EncodedAbsUrl"));

            // fileName is replaced by ows_LinkFilename only when the filename argument is
            // non-empty. Otherwise it keeps that empty argument.
            if (!StringHelper.IsNullOrEmpty(filename))
            {
                fileName = writer.PJ(SharePointConnectionBuilder.BuildXPathAttribute("ows_LinkFilename"));
            }
        }

        public void WritePacked(byte[] certificate, string subject, string issuer, string status, bool[] accept)
        {
            try
            {
                // accept[0] is both the starting verdict passed to CertificateFilter and the slot
                // that returns its answer.
                accept[0] = CertificateFilter.AcceptsCertificate(this.context, certificate, accept[0]);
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

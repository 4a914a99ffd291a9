namespace ceo190K
{
    using System;
    using EvdeFen;
    using System.Data.Common;
    using System.Windows.Forms;

    /// <summary>
    /// Sends a new mail message or an existing draft through Microsoft Graph.
    /// </summary>
    internal class GraphSendMailProcedure : GraphJsonProcedure
    {
        /// <summary>
        /// Builds the request that sends the mail message.
        /// </summary>
        public override void gs()
        {
            String x = Input.GetAttribute("url");
            /// Build JSON to send email
            String idv = Input.GetAttribute("Id");
            String AttachmentsJSONv = AL.DefaultIfEmpty(Input.GetAttribute("Attachments"), "");
            Boolean fe = AL.IsNullOrEmpty(Input.GetAttribute("FileName"));
            if (!fe)
            {
                String FileAttachment = Input.GetAttribute("FileName") + ",";
                fe = AL.IsNullOrEmpty(Input.GetAttribute("LocalFile"));
                if (!fe)
                {
                    FileAttachment += "@" + Input.GetAttribute("LocalFile");
                }
                else
                {
                    FileAttachment += Input.GetAttribute("ContentBytes");
                }
                AttachmentsJSONv = FileAttachment + ";" + AttachmentsJSONv;
            }

            String[] fin = new String[] { "Subject", "Content", "ToRecipients" };
            String[] mapped = new String[] { "Subject", "Body/Content", "ToRecipients" };

            JsonPathWriter FormatJSON = new JsonPathWriter();
            FormatJSON.B(false);
            fe = !AL.IsNullOrEmpty(idv);
            if (!fe)
            {
            for (int i = 0; i < fin.Length; i++)
            {
                fe = AL.IsNullOrEmpty(Input.GetAttribute(fin[i]));
                if (!fe)
                {
                    String val = Input.GetAttribute(fin[i]);

                    fe = !fin[i].Equals("ToRecipients");
                    if (!fe)
                    {
                        String[] arr = AL.Split(Input.GetAttribute(fin[i]), ";");
                        val = "[";
                        foreach (String s in arr)
                        {
                            val = val + "{ \"emailAddress\": { \"address\" : \"" + s + "\" } }" + ",";
                        }
                        val = val + "]";
                        FormatJSON.C("/json/Message/" + mapped[i], val, JsonNode.LiteralKind, false);
                    }
                    else
                    {
                        FormatJSON.C("/json/Message/" + mapped[i], val, JsonNode.StringKind, false);
                    }
                }
            }

            fe = AL.IsNullOrEmpty(AttachmentsJSONv);
            if (!fe)
            {
                String[] arrV = AL.Split(AttachmentsJSONv, ";");
                String attJSON = "[";
                foreach (String s in arrV)
                {
                    fe = AL.IsNullOrEmpty(s);
                    if (!fe)
                    {
                        String[] arrA = AL.Split(s, ",");
                        attJSON = attJSON + "{ \"@odata.type\": \"#Microsoft.OutlookServices.FileAttachment\", \"Name\": \"" + arrA[0] + "\", \"ContentBytes\": \"";
                        fe = !arrA[1].StartsWith("@");
                        if (!fe)
                        {
                            String file = arrA[1].Substring(1);
                            Byte[] FileBytes = AL.ReadAllBytes((IByteSource)AL.FileSource(Context, file));
                            attJSON = attJSON + AL.ToBase64(FileBytes);
                        }
                        else
                        {
                            attJSON = attJSON + arrA[1];
                        }
                        attJSON = attJSON + "\"},";

                    }
                }
                attJSON = attJSON + "]";
                FormatJSON.C("/json/Message/Attachments", attJSON, JsonNode.LiteralKind, false);
            }

            this.g = x + O + "sendMail";
            this.M = FormatJSON.ToString();
            }
            else
            {
                this.g = x + O + "messages/" + idv + "/send";
            }
        }
    }
}

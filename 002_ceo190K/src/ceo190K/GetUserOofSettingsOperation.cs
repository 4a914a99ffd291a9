/*
 * Reads one mailbox's out-of-office settings through a SOAP request and publishes them as a single
 * output row. Run builds the envelope from the OofUser input and an impersonation header, sends
 * it, and requires an XML content type on the response. A response without the text "NoError" is
 * parsed with error mappings and turned into an OperationException. Otherwise the same mapping
 * table receives the settings paths, and the reader parses and publishes one row. If the response
 * holds a SOAP fault, that fault replaces whatever exception was caught, and the exchange is
 * released in the finally block on every path.
 */
using ceo190K;
using System;

namespace ceo190K
{
    /// <summary>
    /// Reads a user's out-of-office settings with GetUserOofSettingsRequest and writes them as one
    /// row.
    /// </summary>
    internal class GetUserOofSettingsOperation : EwsOperationBase, IOperation
    {
        /// <summary>
        /// Builds, sends and parses the request in one pass. Context must be set before
        /// CreateRequest, because the inputs below are read through it.
        /// </summary>
        public void Run(OperationContext mirorelBox)
        {
            Context = mirorelBox;
            // Despite its name, this reader turns the XML response into output rows. Its prefix is
            // "ews" for the settings parse and is cleared before each error parse.
            XmlItemReader writer = new XmlItemReader(mirorelBox);
            writer.SetPrefix("ews");
            writer.SetTrim(true);

            // Maps each response XPath to an output column name. The error and settings paths
            // share this one table: the error path throws after adding its entries, so the
            // settings parse only runs on a table that has not been given them.
            OrderedNameMap fieldXPathsByXPath = new OrderedNameMap();

            CreateRequest();

            // set up variables


            if (AL.IsMacOS())
            {
                // When AL.IsMacOS() holds, the platform HTTP client is set both for the context
                // and through the request config string.
                AL.UsePlatformHttpClient(mirorelBox, null);
                Request.SetConfig("UsePlatformHTTPClient=true");
            }

            // The OofUser value becomes the Mailbox Address. The header string wraps whatever
            // this.Y returns for the two impersonation inputs.
            string user = Context.GetInput("OofUser");
            // The impersonation element is always wrapped in a SOAP header, so the envelope
            // carries a header even when no impersonation is set.
            string impersonationTag = "  <soap:Header>\r\n" + this.Y(Context.GetInput("ImpersonationUser"), Context.GetInput("ImpersonationType")) + "  </soap:Header>\r\n";

            HttpExchange var_IN = new HttpExchange(Request);

            // {0} is the mailbox address and {1} is the header block, which sits before soap:Body.
            var_IN.SetBody(AL.Format(@"<?xml version=""1.0"" encoding=""utf-8""?>
<soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" 
               xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" 
               xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""
               xmlns:m=""http://schemas.microsoft.com/exchange/services/2006/messages""
               xmlns:t=""http://schemas.microsoft.com/exchange/services/2006/types"">
{1}  <soap:Body>
    <m:GetUserOofSettingsRequest>
      <t:Mailbox>
        <t:Address>{0}</t:Address>
      </t:Mailbox>
    </m:GetUserOofSettingsRequest>
  </soap:Body>
</soap:Envelope>",new string[] { user, impersonationTag}));

            // Starts empty so the catch block can tell whether any response text arrived before
            // the failure.
            string responseString = "";
            try
            {
                responseString = new HttpRequestRunner().m(var_IN);

                // Despite its name, this variable holds the response content type. Any type that
                // does not contain "xml" (case-insensitive) raises a 500 error, which then passes
                // through the catch block below.
                string requestString = var_IN.ResponseContentType();
                if (requestString.ToLower().Contains("xml"))
                {
                    writer.SetContentType(requestString);
                }
                else
                {
                    throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", new object[1] { requestString });
                }

                // see if there's a response error
                if (!(responseString.IndexOf("NoError") >= 0))
                {
                    // A response that lacks the text "NoError" anywhere is treated as an error.
                    // Two error shapes are mapped: an Envelope/Body/Fault with an ErrorCode
                    // detail, and a ResponseMessage with a ResponseCode.
                    fieldXPathsByXPath.Put("/Envelope/Body/Fault/detail/ErrorCode", "FaultCode");
                    fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultstring", "FaultString");
                    fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/ResponseMessage/ResponseCode", "ResponseCode");
                    fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/ResponseMessage/MessageText", "MessageText");
                    writer.SetPrefix("");
                    // The root base path is used here because the two error shapes sit under
                    // different elements.
                    writer.SetMappings(fieldXPathsByXPath, "/", false);
                    writer.Parse(responseString);
                    SimpleList<OperationItem> errorNodes = writer.Items() as SimpleList<OperationItem>;
                    // "<code>" is replaced by whichever code is found. For example, FaultCode "E1"
                    // gives "ExchangeError [E1]" with FaultString as the text. If neither code is
                    // present, the literal "<code>" stays and the text is empty.
                    string errorString = "ExchangeError [<code>]";
                    string faultString = "";
                    // Only the first parsed item is examined. FaultCode is checked before
                    // ResponseCode.
                    OperationItem errorNode = errorNodes.Get(0);

                    // check for Envelope/Body/Fault errors...
                    if (!AL.IsNullOrEmpty(errorNode.GetAttribute("FaultCode")))
                    {
                        errorString = errorString.Replace("<code>", errorNode.GetAttribute("FaultCode"));
                        faultString = errorNode.GetAttribute("FaultString");
                    }
                    else if (!AL.IsNullOrEmpty(errorNode.GetAttribute("ResponseCode")))
                    {
                        // or Envelope/Body/GetUserOofSettingsResponse/ResponseMessage errors...
                        errorString = errorString.Replace("<code>", errorNode.GetAttribute("ResponseCode"));
                        faultString = errorNode.GetAttribute("MessageText");
                    }

                    // This throw is itself caught by the catch below, where a "<s:Fault>" in the
                    // response replaces it.
                    throw new OperationException(errorString, faultString);
                }

                // The six settings columns are read relative to the OofSettings base path passed
                // to SetMappings.
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/OofState", "OofState");
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/ExternalAudience", "ExternalAudience");
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/Duration/StartTime", "StartTime");
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/Duration/EndTime", "EndTime");
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/InternalReply/Message", "InternalReply");
                fieldXPathsByXPath.Put("/Envelope/Body/GetUserOofSettingsResponse/OofSettings/ExternalReply/Message", "ExternalReply");
                // StartTime and EndTime are read from the Duration element, so they appear in the
                // row only when the server returns a duration.
                writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/GetUserOofSettingsResponse/OofSettings", false);
                writer.Parse(responseString);

                // Publish emits the single row that was built by the parse just before it.
                writer.Publish();
            }
            catch (Exception e)
            {
                // A SOAP fault found in the response becomes the reported error in place of the
                // caught exception, with faultcode as the code and faultstring as the text.
                if (!AL.IsNullOrEmpty(responseString) && responseString.IndexOf("<s:Fault>") > -1)
                {
                    // The check above looks for the literal "<s:Fault>" tag. The faultcode becomes
                    // the bracketed code and the faultstring becomes the message, for example
                    // faultcode "F1" gives "ExchangeError [F1]".
                    fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
                    fieldXPathsByXPath.Put("/Envelope/Body/Fault/faultstring", "MessageText");
                    writer.SetPrefix("");
                    writer.SetMappings(fieldXPathsByXPath, "/Envelope/Body/Fault", false);
                    writer.Parse(responseString);
                    SimpleList<OperationItem> responseCodeErrorCnodes = writer.Items() as SimpleList<OperationItem>;
                    e = new OperationException("ExchangeError [" + responseCodeErrorCnodes.Get(0).GetAttribute("ResponseCode") + "]", responseCodeErrorCnodes.Get(0).GetAttribute("MessageText"));
                }
                // Every failure leaves Run wrapped in a WrappedOperationException, whether it is
                // the original exception or the rebuilt fault.
                throw new WrappedOperationException(e);
            }
            finally
            {
                // Runs on success and on failure, so the exchange is released however Run exits.
                var_IN.Release();
            }
        }

        /// <summary>
        /// Returns the descriptor text built by p, which lists the settings, connection, proxy and
        /// firewall inputs and the six output columns.
        /// </summary>
        public string Describe()
        {
            return p();
        }

        /// <summary>
        /// Returns the descriptor text listing the inputs and outputs for the out-of-office read.
        /// </summary>
        protected internal virtual string p()
        {
            string a =
                "<mirorel:info desc='Updates the specified Item on an Exchange Instance.'>" +
                OperationInputInfo.SettingsInput("ews") +
                "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true />" +
                "<input name=user           desc='The user to use for authenticating to the Exchange server.' required=false />" +
                "<input name=password       desc='The password to use for authenticating to the Exchange server.' required=false />" +
                "<input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' />" +
                "<input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' />" +
                "<input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' />" +
                "<input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' />" +
                "<input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/>" +
                "<input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/>" +
                "<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />" +
                "<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />" +
                "<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />" +
                "<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />" +
                "<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>" +
                "<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />" +
                "<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />" +
                "<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />" +
                "<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />" +
                "<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />" +
                "<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' />" +
                "<input name='proxy_authtoken'   desc='The proxy authentication token.' />" +
                "<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>" +
                "<input name=logfile      desc='Specifies a file where the request and response XML is logged.'/>" +
                "<input name=verbosity    desc='An integer describing the level of logging detail to use.'/>" +
                "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
                "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" +
                "<input  name=user              desc='The email address of the user whose OOF settings to retrieve.' />" +
                "<output name=OofState          desc='The user's Out of Office (OOF) state. (Disabled or Enabled or Scheduled)' />" +
                "<output name=ExternalAudience  desc='The value that determines to whom external Out of Office (OOF) messages are sent. (None or Known or All)' />" +
                "<output name=StartTime         desc='Represents the start of the time span set with an OOF status.' />" +
                "<output name=EndTime           desc='Represents the end of the time span set with an OOF status.' />" +
                "<output name=InternalReply     desc='The out of office (OOF) response sent to other users in the user's domain or trusted domains.' />" +
                "<output name=ExternalReply     desc='The out of office (OOF) response that is sent to addresses outside the recipient's domain or trusted domains.' />" +
                "</mirorel:info>";
            return a;
        }
    }
}

/*
 * Sends an existing Exchange item by posting an EWS SendItem SOAP request, then publishes the
 * response class, code and message text. Run reads its settings from the OperationContext, builds
 * an optional SavedItemFolderId block, fills the SOAP template and passes it to HttpRequestRunner
 * through an HttpExchange. The reply must have an XML content type; an XmlItemReader then parses
 * it, with mappings that point at the SendItemResponseMessage element. Any exception inside the
 * request block is rethrown as a WrappedOperationException. When the body holds a SOAP fault, the
 * exception is first replaced by an "ExchangeError" OperationException. The exchange is released
 * on every exit from that block.
 */
using System;
using System.Data;
using System.IO;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Linq;

namespace ceo190K {
  class ExchangeSendItem : EwsOperationBase, IOperation {

    public void Run(OperationContext mirorel) {
      Context = mirorel;
      XmlItemReader log = new XmlItemReader(mirorel);
      log.SetPrefix("ews");

      // Maps absolute response paths to output column names. The fault handler reuses this map, so
      // entries added before a failure are still in it when the fault paths are put.
      OrderedNameMap responseSchema = new OrderedNameMap();
      // Request is read only after this call, both for the configuration below and when the
      // HttpExchange is built.
      CreateRequest();

      if (AL.IsMacOS()) {
        AL.UsePlatformHttpClient(mirorel, null);
        base.Request.SetConfig("UsePlatformHTTPClient=true");
      }

      // The platform input becomes the RequestServerVersion attribute: "Exchange_Online" is sent
      // as "Exchange2013_SP1", and any other value, such as "Exchange2010", is passed unchanged.
      // Equals is called on the input outside the try block, so a null platform would throw before
      // any request is made.
      string exchangeVersion = mirorel.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : mirorel.GetInput("platform");

      // Whatever Y returns for the impersonation user and type is inserted, unescaped, into slot
      // {5} just before the closing soap:Header tag.
      string impersonation = Y(mirorel.GetInput("ImpersonationUser"), mirorel.GetInput("ImpersonationType"));

      // Lower-cased, this flag fills the SaveItemToFolder attribute, e.g. true becomes "true";
      // when it is false no folder block is built and slot {4} stays empty.
      bool saveItemToFolder = AL.ParseBool(mirorel.GetInput("savetofolder"), true);
      string savedItemFolder = "";
      if (saveItemToFolder) {
        string folder = AL.DefaultIfEmpty(mirorel.GetInput("saveditemfolder"), "SentItems");
        // Only this lower-cased copy is matched against the list, so "SentItems" and "SENTITEMS"
        // both match "sentitems".
        string checkFolder = folder.ToLower();

        // The three searches cover the ends of the list. ",inbox," matches an inner entry through
        // the first search. "calendar", the first entry, has no leading comma and is found only by
        // the third. "adminauditlogs", the last entry, has no trailing comma and is found only by
        // the second.
        bool isWellKnownFolder = "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs".IndexOf("," + checkFolder + ",") > -1
          || "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs".IndexOf("," + checkFolder) > -1
          || "calendar,contacts,deleteditems,drafts,inbox,journal,notes,outbox,sentitems,tasks,msgfolderroot,root,junkemail,searchfolders,voicemail,recoverableitemsroot,recoverableitemsdeletions,recoverableitemsversions,recoverableitemspurges,archiveroot,archivemsgfolderroot,archivedeleteditems,archiveinbox,archiverecoverableitemsroot,archiverecoverableitemsdeletions,archiverecoverableitemsversions,archiverecoverableitemspurges,syncissues,conflicts,localfailures,serverfailures,recipientcache,quickcontacts,conversationhistory,todosearch,mycontacts,directory,imcontactlist,peopleconnect,favorites,publicfoldersroot,adminauditlogs".IndexOf(checkFolder + ",") > -1;
        // A recognised name is sent in lower case; any other name, such as "Project Files", keeps
        // the case it was given.
        if (isWellKnownFolder) {
          folder = checkFolder;
        }
        // The folder, the recognised flag and the raw platform input go to C. Its result fills
        // slot {0} of SAVED_ITEM_FOLDER, and that block is later placed in slot {4} after
        // m:ItemIds.
        savedItemFolder = string.Format(SAVED_ITEM_FOLDER, C(folder, isWellKnownFolder, mirorel.GetInput("platform")));
      }

      string itemId = mirorel.GetInput("itemid");
      string itemChangeKey = mirorel.GetInput("itemchangekey");

      HttpExchange xtw = new HttpExchange(Request);
      // Slots are {0} version, {1} save flag, {2} item id, {3} change key, {4} folder block and
      // {5} impersonation. SecurityElement.Escape turns <, >, &, quotes and apostrophes into
      // entities, so the three user-supplied values cannot end the quoted attributes early. The
      // folder block and impersonation header are inserted as already built.
      xtw.SetBody(string.Format(SOAP, System.Security.SecurityElement.Escape(exchangeVersion), saveItemToFolder.ToString().ToLower(), System.Security.SecurityElement.Escape(itemId), System.Security.SecurityElement.Escape(itemChangeKey), savedItemFolder, impersonation));

      string xml = "";
      try {
        // xml is set only when this call returns, so if it throws the body stays empty and the
        // fault handler skips fault parsing.
        xml = new HttpRequestRunner().m(xtw);
        string tempDirty = xtw.ResponseContentType();

        // The test is case-insensitive and loose: "text/xml; charset=utf-8" passes, while
        // "text/html" raises a code 500 error that the catch block below handles like any other
        // failure.
        if (tempDirty.ToLower().Contains("xml")) {
          log.SetContentType(tempDirty);
        } else {
          throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", tempDirty);
        }

        // An "@" suffix reads an attribute of itemBase and a "/" suffix reads a child element. So
        // ResponseClass comes from the SendItemResponseMessage attribute, and the other two
        // columns come from its children.
        responseSchema.Put(itemBase + "@ResponseClass", "ResponseClass");
        responseSchema.Put(itemBase + "/ResponseCode", "ResponseCode");
        responseSchema.Put(itemBase + "/MessageText", "MessageText");

        // itemBase is passed as the element path the items are read from, so all three mapped
        // paths share the same response message.
        log.SetMappings(responseSchema, itemBase, false);

        log.Parse(xml);
        log.Publish();

        // Returning from inside try still runs the finally block, so the exchange is released on
        // success too.
        return;
      }
      catch (Exception ex1) {
        // Faults are recognised only by the literal "<s:Fault>" text; a body without it, or no
        // body at all, leaves the original exception unchanged.
        if (!AL.IsNullOrEmpty(xml) && xml.IndexOf("<s:Fault>") > -1) {
          responseSchema.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
          responseSchema.Put("/Envelope/Body/Fault/faultstring", "MessageText");

          // The prefix is cleared before the fault paths are mapped, unlike the "ews" prefix used
          // for the normal response.
          log.SetPrefix("");
          log.SetMappings(responseSchema, "/Envelope/Body/Fault", false);
          log.Parse(xml);
          SimpleList<OperationItem> dr = log.Items();
          // Only the first parsed item is used. For example, a faultcode of "ErrorInvalidRequest"
          // gives the message "ExchangeError [ErrorInvalidRequest]", with the faultstring passed
          // as the second argument.
          ex1 = new OperationException("ExchangeError [" + dr.Get(0).GetAttribute("ResponseCode") + "]", dr.Get(0).GetAttribute("MessageText"));
        }
        // Every caught exception, whether replaced by the fault text or not, leaves wrapped in the
        // same exception type.
        throw new WrappedOperationException(ex1);
      }
      finally {
        // Release runs after success, after the content-type error and after any other exception
        // raised in the try block.
        xtw.Release();
      }
    }
    #region SOAP
    /// <summary>
    /// Slot {0} takes the folder element built by C. The CRLF endings and indentation line the
    /// block up inside m:SendItem when it fills slot {4} of SOAP.
    /// </summary>
    private const string SAVED_ITEM_FOLDER = "      <m:SavedItemFolderId>\r\n{0}      </m:SavedItemFolderId>\r\n";
    /// <summary>
    /// The template takes six slots in string.Format order. Slots {4} and {5} are whole lines that
    /// may be empty, so each is followed directly by the indentation of the next closing tag.
    /// </summary>
    private const string SOAP = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" \r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" \r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" \r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\" >\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{5}  </soap:Header>\r\n  <soap:Body>\r\n    <m:SendItem SaveItemToFolder=\"{1}\">\r\n      <m:ItemIds>\r\n        <t:ItemId Id=\"{2}\" ChangeKey=\"{3}\" />\r\n      </m:ItemIds>\r\n{4}    </m:SendItem>\r\n  </soap:Body>\r\n</soap:Envelope>";
    /// <summary>
    /// The path starts at Envelope and carries no namespace prefixes; the three column paths in Run
    /// and the item path are all built from it.
    /// </summary>
    private static string itemBase = "/Envelope/Body/SendItemResponse/ResponseMessages/SendItemResponseMessage";
    #endregion
    /// <summary>
    /// Describe returns the virtual MIROREL text, so a subclass that overrides MIROREL changes what
    /// Describe reports.
    /// </summary>
    public string Describe() {
      return MIROREL();
    }

    /// <summary>
    /// Describes the operation's inputs and outputs for the caller.
    /// </summary>
    protected internal virtual string MIROREL() {
      // The output names ResponseClass, ResponseCode and MessageText are the column names mapped
      // in Run, so renaming one needs both places changed. The ews settings inputs from
      // OperationInputInfo.SettingsInput come before the connection, proxy, logging and item
      // inputs.
      string rstream = "<mirorel:info desc='Updates the specified Item on an Exchange Instance.'>"
             + OperationInputInfo.SettingsInput("ews")
             + "<input name=server         desc='The URL to use for connecting to the Exchange server.' required=true />"
             + "<input name=user           desc='The user to use for authenticating to the Exchange server.' required=false />"
             + "<input name=password       desc='The password to use for authenticating to the Exchange server.' required=false />"
             + "<input name=cookies        desc='The cookies to use for authenticating to the online Exchange server.' />"
             + "<input name=authscheme\t\t  desc='The scheme to use when authenticating to the Exchange server.' values='NTLM,BASIC,DIGEST,NONE,NEGOTIATE,KERBEROSDELEGATION,OAUTH' default='BASIC' />"
             + "<input name=kerberosspn    desc='The Service Principal Name for the Kerberos Domain Controller.' />"
             + "<input name=usesso         desc='Whether or not to use Single Sign-On to authenticate to Exchange.' />"
             + "<input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/>"
             + "<input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/>"
             + "<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />"
             + "<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />"
             + "<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />"
             + "<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />"
             + "<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>"
             + "<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />"
             + "<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />"
             + "<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />"
             + "<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />"
             + "<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />"
             + "<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' />"
             + "<input name='proxy_authtoken'   desc='The proxy authentication token.' />"
             + "<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>"
             + "<input name=logfile      desc='Specifies a file where the request and response XML is logged.'/>"
             + "<input name=verbosity    desc='An integer describing the level of logging detail to use.'/>"
             + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
             + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
             + "<input name=itemid                desc='The ID of the item to be updated.' />"
             + "<input name=itemchangekey         desc='The ChangeKey of the item to be updated.' />"
             + "<input name=savetofolder          desc='Boolean value to determine whether or not to save the item.'/>"
             + "<input name=saveditemfolder       desc='The folder where the item will be saved. Defaults to SentItems.'/>"
             + "<output name=ResponseClass        desc='The overall class of the response for the SendItem operation (Success/Warning/Error).'/>"
             + "<output name=ResponseCode         desc='A response code for the SendItem operation.'/>"
             + "<output name=MessageText          desc='Specific message text describing any errors or warning for the SendItem operation.'/>"
             + "</mirorel:info>";
      return rstream;
    }
  }
}

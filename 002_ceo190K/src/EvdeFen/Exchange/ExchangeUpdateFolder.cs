/*
 * Updates an Exchange folder by posting an EWS UpdateFolder SOAP request, then publishes the
 * folder's new Id and ChangeKey. Run stores the OperationContext and has GenerateUpdateFields turn
 * the indexed fieldname, fieldvalue, fieldotheruri, fieldotherindex and fieldotherxpath inputs
 * into SetFolderField elements. Those fill the SOAP template along with the folder id, change key,
 * version and an overwrite attribute. A reply whose body lacks "NoError" is read for its
 * ResponseCode and MessageText, which are thrown; otherwise each folder type in
 * FindFolderOperation.b gets its own mapping, parse and publish. Exceptions in the request block
 * are rethrown wrapped, first replaced by the fault text when the body holds "<s:Fault>", and the
 * HttpExchange is released on every exit from that block.
 */
using System;
using System.Data;
using System.Xml.Xsl;
using System.IO;
using System.Xml.XPath;
using System.Linq;

namespace ceo190K {
  class ExchangeUpdateFolder : EwsOperationBase, IOperation {

    public void Run(OperationContext mirorel) {
      // Context must be set before GenerateUpdateFields runs, because that method reads every
      // field input through Context.
      Context = mirorel;
      XmlItemReader log = new XmlItemReader(mirorel);
      log.SetPrefix("ews");

      // This map is replaced on each folder-type pass, so the fault handler adds its paths to
      // whichever map was current when the failure happened.
      OrderedNameMap responseSchema = new OrderedNameMap();

      CreateRequest();
      if (AL.IsMacOS()) {
        AL.UsePlatformHttpClient(mirorel, null);
        Request.SetConfig("UsePlatformHTTPClient=true");
      }

      string folderName = mirorel.GetInput("foldername");
      string parentFolderName = mirorel.GetInput("parentfoldername");
      string folderId = mirorel.GetInput("folderid");
      string folderChangeKey = mirorel.GetInput("folderchangekey");
      // "Exchange_Online" is sent as "Exchange2013_SP1", and any other platform value is sent
      // unchanged. A null platform would throw here, outside the try block.
      string exchangeVersion = mirorel.GetInput("platform").Equals("Exchange_Online") ? "Exchange2013_SP1" : mirorel.GetInput("platform");

      string impersonation = Y(mirorel.GetInput("ImpersonationUser"), mirorel.GetInput("ImpersonationType"));

      // The folder name only chooses the update element through N; the field values come from the
      // indexed inputs.
      string updateFields = GenerateUpdateFields(folderName);
      // The returned text is a complete attribute and is placed unescaped inside the
      // m:UpdateFolder start tag.
      string conflictResolution = ConflictResolution(folderName);
      HttpExchange xtw = new HttpExchange(Request);
      // Slots are {0} version, {1} conflict attribute, {2} folder id, {3} change key, {4}
      // SetFolderField markup and {5} impersonation. Only the version, id and change key pass
      // through SecurityElement.Escape; the rest are inserted as built.
      xtw.SetBody(string.Format(SOAP, System.Security.SecurityElement.Escape(exchangeVersion), conflictResolution, System.Security.SecurityElement.Escape(folderId), System.Security.SecurityElement.Escape(folderChangeKey), updateFields, impersonation));

      string xml = "";
      try {
        // xml is set only when the call returns, so a failure here leaves it empty and the fault
        // handler skips fault parsing.
        xml = new HttpRequestRunner().m(xtw);
        string tempDirty = xtw.ResponseContentType();

        // "text/xml; charset=utf-8" passes this case-insensitive test, while any type without
        // "xml" raises a code 500 error that the catch below handles.
        if (tempDirty.ToLower().Contains("xml")) {
          log.SetContentType(tempDirty);
        } else {
          throw OperationErrors.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", tempDirty);
        }

        // Success is a plain substring search of the whole body, so a reply whose ResponseCode is
        // NoError skips this block. Any other reply has the first message's code and text thrown
        // as "ExchangeError [code]", which the catch then wraps.
        if (xml.IndexOf("NoError") < 0) {
          responseSchema.Put("/Envelope/Body/UpdateFolderResponse/ResponseMessages/UpdateFolderResponseMessage/ResponseCode", "ResponseCode");
          responseSchema.Put("/Envelope/Body/UpdateFolderResponse/ResponseMessages/UpdateFolderResponseMessage/MessageText", "MessageText");

          // The prefix is cleared here, as it is for the fault paths below, unlike the "ews"
          // prefix kept for the folder mappings.
          log.SetPrefix("");
          log.SetMappings(responseSchema, "/Envelope/Body/UpdateFolderResponse/ResponseMessages/UpdateFolderResponseMessage", false);
          log.Parse(xml);
          SimpleList<OperationItem> dr = log.Items();
          throw new OperationException("ExchangeError [" + dr.Get(0).GetAttribute("ResponseCode") + "]", dr.Get(0).GetAttribute("MessageText"));
        }

        // The folder element is named after the folder's type, so each type in FindFolderOperation.b is tried,
        // as GetFolder does: with "Folder" this gives .../Folders/Folder/FolderId, whose Id and
        // ChangeKey attributes become the output columns.
        foreach (string folderType in FindFolderOperation.b) {
          string folders = string.Format(GRID_BASE, folderType);
          // A fresh map per type keeps the previous type's Id and ChangeKey paths out of this
          // pass.
          responseSchema = new OrderedNameMap();
          responseSchema.Put(folders + "@Id", "FolderId");
          responseSchema.Put(folders + "@ChangeKey", "ChangeKey");
          log.SetMappings(responseSchema, folders, false);
          log.Parse(xml);

          // Publish runs once per folder type, each time right after that type's parse.
          log.Publish();
        }
      }
      catch (Exception ex1) {
        // Faults are recognised only by the literal "<s:Fault>". The "NoError" exception above
        // reaches here too and is replaced only if that text is present.
        if (!AL.IsNullOrEmpty(xml) && xml.IndexOf("<s:Fault>") > -1) {
          responseSchema.Put("/Envelope/Body/Fault/faultcode", "ResponseCode");
          responseSchema.Put("/Envelope/Body/Fault/faultstring", "MessageText");

          log.SetPrefix("");
          log.SetMappings(responseSchema, "/Envelope/Body/Fault", false);
          log.Parse(xml);
          SimpleList<OperationItem> dr = log.Items();
          ex1 = new OperationException("ExchangeError [" + dr.Get(0).GetAttribute("ResponseCode") + "]", dr.Get(0).GetAttribute("MessageText"));
        }
        // Every caught exception, replaced or not, leaves wrapped in the same exception type.
        throw new WrappedOperationException(ex1);
      }
      finally {
        // Release runs after success and after any exception raised in the try block.
        xtw.Release();
      }
    }

    #region SOAP
    /// <summary>
    /// {1} lands inside the m:UpdateFolder start tag, so it must be attribute text. {4} lands
    /// inside t:Updates, and {5} comes before the closing soap:Header.
    /// </summary>
    private const string SOAP = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"\r\n               xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"\r\n               xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"\r\n               xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"\r\n               xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\">\r\n  <soap:Header>\r\n    <t:RequestServerVersion Version=\"{0}\" />\r\n{5}  </soap:Header>\r\n  <soap:Body>\r\n    <m:UpdateFolder {1}>\r\n      <m:FolderChanges>\r\n        <t:FolderChange>\r\n          <t:FolderId Id=\"{2}\" ChangeKey=\"{3}\"/>\r\n          <t:Updates>\r\n{4}          </t:Updates>\r\n        </t:FolderChange>\r\n      </m:FolderChanges>\r\n    </m:UpdateFolder>\r\n  </soap:Body>\r\n</soap:Envelope>\r\n";
    /// <summary>
    /// The path has no namespace prefixes and is matched under the "ews" prefix set at the start of
    /// Run, which the success path never clears.
    /// </summary>
    private const string GRID_BASE = "/Envelope/Body/UpdateFolderResponse/ResponseMessages/UpdateFolderResponseMessage/Folders/{0}/FolderId";

    /// <summary>
    /// The loop runs once per fieldname value and reads the other four lists at the same index x,
    /// so every list is aligned with fieldname. For example, take fieldname "DisplayName",
    /// fieldotheruri "folder:DisplayName", no index or xpath, and an update tag of "Folder". Entry
    /// 0 then sets t:SetFolderField[0]/t:FieldURI@FieldURI to the URI and
    /// t:SetFolderField[0]/t:Folder to the value. The builder text, set up with
    /// WriteDeclaration(false), becomes slot {4} of SOAP.
    /// </summary>
    private string GenerateUpdateFields(string folderName) {
      XmlPathBuilder sb = new XmlPathBuilder();
      sb.WriteDeclaration(false);
      // N's result is the element name under SetFolderField that carries the new value.
      string updateTag = N(folderName);

      int x = 0;
      while (x < Context.CountInput("fieldname")) {
        // The [x] index keeps each field in its own SetFolderField element.
        string updateField = "t:SetFolderField[" + x + "]";
        string urifield = "";
        string keyattr = "";
        string fieldIndex = Context.GetInputAt("fieldotherindex", x);
        string fieldXpath = Context.GetInputAt("fieldotherxpath", x);
        string fieldUri = Context.GetInputAt("fieldotheruri", x);
        string fieldValue = Context.GetInputAt("fieldvalue", x);
        string fieldName = Context.GetInputAt("fieldname", x);

        // The test is a substring search of that text. Both recurrence names, and an empty
        // fieldName, skip the whole entry while x still advances.
        if (!"Recurrence_Type,Recurrence_Duration".Contains(fieldName)) {
          // Without an index, the field is named by a plain FieldURI. With one, an IndexedFieldURI
          // gets both the URI and the index as attributes.
          if (AL.IsNullOrEmpty(fieldIndex)) {
            urifield = updateField + "/t:FieldURI@FieldURI";
            sb.Set(urifield, fieldUri);
          } else {
            urifield = updateField + "/t:IndexedFieldURI@FieldURI";
            sb.Set(urifield, fieldUri);
            urifield = updateField + "/t:IndexedFieldURI@FieldIndex";
            sb.Set(urifield, fieldIndex);
          }

          urifield = updateField + "/" + updateTag;

          // A name containing "_Aggregate" is added as a child element under the update tag, e.g.
          // "t:SetFolderField[0]/Folder/Size_Aggregate".
          if (fieldName.IndexOf("_Aggregate") > -1) {
            urifield = urifield + "/" + fieldName;
          }

          // A non-empty XPath replaces the whole value path with the result of u, including any
          // "_Aggregate" step just added.
          if (!AL.IsNullOrEmpty(fieldXpath)) {
            urifield = updateField + "/" + u(updateTag, fieldXpath, fieldIndex);
          }
          // A trailing slash, as left when the update tag is empty, is removed, e.g.
          // "t:SetFolderField[0]/" becomes "t:SetFolderField[0]".
          if (urifield.Substring(urifield.Length - 1).Equals("/")) {
            urifield = urifield.Substring(0, urifield.Length - 1);
          }
          // "t:SetFolderField[0]/Folder/Name" becomes "t:SetFolderField[0]/t:Folder/t:Name"; the
          // first step already carries its prefix.
          urifield = AddNamespacePrefix("t", updateTag, urifield);

          // Only the first placeholder found is handled, in this order. With "{key}", the path up
          // to the placeholder is kept as keyattr for the Key attribute and the placeholder is
          // removed, e.g. ".../t:Entry{key}/t:Street" gives keyattr ".../t:Entry".
          if (urifield.Contains("{key}")) {
            keyattr = urifield.Substring(0, urifield.IndexOf("{key}"));
            urifield = urifield.Replace("{key}", "");
          } else if (urifield.Contains("{rec_type}")) {
            // The recurrence placeholders are filled with the results of the parameterless Y and
            // Q.
            urifield = urifield.Replace("{rec_type}", Y());
          } else if (urifield.Contains("{rec_dur}")) {
            urifield = urifield.Replace("{rec_dur}", Q());
          }
          sb.Set(urifield, fieldValue);

          // With an index, Key goes on the element that preceded {key} if there was one, and
          // otherwise on the value element itself. Without an index, no Key is written.
          if (!AL.IsNullOrEmpty(fieldIndex)) {
            if (!AL.IsNullOrEmpty(keyattr)) {
              sb.Set(keyattr + "@Key", fieldIndex);
            } else {
              sb.Set(urifield + "@Key", fieldIndex);
            }
          }
        }
        x++;
      }
      return sb.ToString();
    }
    /// <summary>
    /// Every "/" gains the prefix, so steps after the first must be unprefixed on input; a step
    /// already written as "t:Folder" would become "t:t:Folder".
    /// </summary>
    private string AddNamespacePrefix(string prefix, string tag, string xpath) {
      return xpath.Replace("/", "/" + prefix + ":");
    }
    /// <summary>
    /// The attribute text is fixed; folderName does not affect it.
    /// </summary>
    private string ConflictResolution(string folderName) {
      return "ConflictResolution=\"AlwaysOverwrite\"";
    }
    #endregion

    /// <summary>
    /// Describe returns the virtual MIROREL text, so an override of MIROREL changes what it
    /// reports.
    /// </summary>
    public string Describe() {
      return MIROREL();
    }

    protected internal virtual string MIROREL() {
      // The fieldname#, fieldvalue# and related entries describe inputs that GenerateUpdateFields
      // reads by index through CountInput and GetInputAt. The ews settings inputs from
      // OperationInputInfo.SettingsInput come first.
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
             + "<input name=folderid                desc='The ID of the item to be updated.' />"
             + "<input name=folderchangekey         desc='The ChangeKey of the item to be updated.' />"
             + "<input name=foldername            desc='The folder where the item to be updated is contained.'/>"
             + "<input name=platform              desc='The Exchange platform to use for the request.'/>"
             + "<input name=fieldname#            desc='The names of the columns to be updated.'/>"
             + "<input name=fieldvalue#           desc='The value of the columns to be updated.'/>"
             + "<input name=fieldotherxpath#      desc='The XPath of the column for the request/response.'/>"
             + "<input name=fieldotherindex#      desc='The index used to distinguished IndexedFields.'/>"
             + "<input name=fielduri#             desc='The Exchange-specific URI for the column.'/>"
             + "<output name=folderid               desc='The ID of the item.' />"
             + "<output name=folderchangekey        desc='The ChangeKey of the item.' />"
             + "<output name=*                    desc='Entities may be returned with many values.'/>"
             + "</mirorel:info>";
      return rstream;
    }

    private static string[] columnsNeedingPaths = new string[] { "contacts:PhysicalAddress" };
  }
}

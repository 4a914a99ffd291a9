/*
 * Reads the role definition bindings of one role assignment through the SharePoint REST API and
 * emits one output row per binding. Execute sets up a SharePointConnector with a
 * SoapResponseParser that takes this object as its listener. It then uses the URL given in
 * RoleDefinitionBindingsDeferred, or builds one from listname, the optional itemid and
 * principalId. Parsed entries come back through IParseListener to ProcessRecord. ProcessRecord
 * copies id, name, description and the nested High/Low base permissions into the shared
 * CommandArguments and pushes a row. Once the request finishes, any error the parser reports
 * through GetError is thrown.
 */
namespace ODataProvider {
internal class GetRoleDefinitionBindings : ConnectionCommandBase,IParseListener {
  /// <summary>
  /// Assigned at the start of Execute and used by ProcessRecord to write rows, so ProcessRecord
  /// relies on Execute having run first.
  /// </summary>
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    SoapResponseParser parser;
    SharePointConnector connector;
    string url;
    string listName;
    string itemId;
    string principalId;
    // Stored before the parser and connector exist, so callbacks made while the request runs find
    // the context set.
    context = args;
    parser = new SoapResponseParser(this, false);
    connector = new SharePointConnector(args, parser);
    connector.Configure();
    url = args.GetVariable("RoleDefinitionBindingsDeferred");
    // A deferred URL, when present, is used as it is, and the listname and principalId checks
    // below are skipped entirely.
    if (StringHelper.IsNullOrEmpty(url)) {
      listName = args.GetVariable("listname");
      itemId = args.GetVariable("itemid");
      principalId = args.GetVariable("principalId");
      // listname and principalId are required only when the URL is built here. itemid is optional
      // and selects the item-level form of the URL.
      if (StringHelper.IsNullOrEmpty(listName)) {
        throw ErrorMessages.CreateError("SharePointException","An list name must be specified.");
      }
      if (StringHelper.IsNullOrEmpty(principalId)) {
        throw ErrorMessages.CreateError("SharePointException","An RoleAssignment principal id must be specified.");
      }
      if (StringHelper.IsNullOrEmpty(itemId)) {
        // Without itemid the bindings are read at list level. Example: listName Docs and
        // principalId 7 give
        // <api>/lists/getbytitle('Docs')/roleassignments/getbyprincipalid(7)/RoleDefinitionBindings,
        // after each value has passed through connector.EncodePlusSigns.
        url = StringHelper.Format("" + connector.GetApiUrl() + "/lists/getbytitle('{0}')/roleassignments/getbyprincipalid({1})/RoleDefinitionBindings",connector.EncodePlusSigns(new string[] { listName, principalId }));
      } else {
        url = StringHelper.Format("" + connector.GetApiUrl() + "/lists/getbytitle('{0}')/items('{1}')/roleassignments/getbyprincipalid({2})/RoleDefinitionBindings",connector.EncodePlusSigns(new string[] { listName, itemId, principalId }));
      }
    }
    connector.ExecuteRequest(args,url,"GET",null);
    // The check runs only after the request returns, so rows that ProcessRecord already pushed are
    // not withdrawn when the parser's error is then thrown.
    if (parser.GetError() != null) {
      throw parser.GetError();
    }
  } // Execute
  public string GetDescription() {
    string t;
    t = ""
+"<mirorel:info desc='Lists the RoleDefinitions on specified item in the specified the list.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<input "
+"name=listname                        desc='A string that contains the name of the list.' />"
+"<input "
+"name=itemid                          desc='A string that contains the id of the item.' />"
+"<input "
+"name=principalId                     desc='' />"
+"<output name=id                             desc='' />"
+"<output name=name                           desc='' />"
+"<output name=description                    desc='' />"
+"<output name=PermissionHigh                 desc='' />"
+"<output name=PermissionLow                  desc='' />"
+"</mirorel:info>";
    return t;
  } // GetDescription

  /// <summary>
  /// Called once per parsed entry. Each entry becomes exactly one output row, finished by PushResult after
  /// all properties are copied.
  /// </summary>
  void IParseListener.tH(ParsedEntry entry) { ProcessRecord(entry); }
  /// <summary>
  /// Walks the parallel propertyNames and propertyValues lists by the same index. Keys match
  /// case-insensitively, and unknown keys are ignored. A BasePermissions value is itself a
  /// ParsedEntry, whose High and Low entries go to PermissionHigh and PermissionLow.
  /// </summary>
  public void ProcessRecord(ParsedEntry entry) {
    for (int i=0;i<entry.propertyNames.F();i++) {
      string key;
      object value;
      key = (string)entry.propertyNames.vS(i);
      value = entry.propertyValues.vS(i);
      if (StringHelper.EqualsIgnoreCase("BasePermissions",key)) {
        ParsedEntry mBase;
        // The cast throws InvalidCastException if the BasePermissions value is not a nested
        // ParsedEntry, and the casts below do the same for non-string values.
        mBase = (ParsedEntry)value;
        for (int j=0;j<mBase.propertyNames.F();j++) {
          string bkey;
          string bvalue;
          bkey = (string)mBase.propertyNames.vS(j);
          bvalue = (string)mBase.propertyValues.vS(j);
          if (StringHelper.EqualsIgnoreCase("High",bkey)) {
            context.SetProperty("PermissionHigh",bvalue);
          } else if (StringHelper.EqualsIgnoreCase("Low",bkey)) {
            context.SetProperty("PermissionLow",bvalue);
          }
        }
      } else if (StringHelper.EqualsIgnoreCase("id",key)) {
        context.SetProperty("id",(string)value);
      } else if (StringHelper.EqualsIgnoreCase("name",key)) {
        context.SetProperty("name",(string)value);
      } else if (StringHelper.EqualsIgnoreCase("description",key)) {
        context.SetProperty("description",(string)value);
      }
    }
    // type is written on every row, whichever keys the entry carried, and PushResult then closes
    // the row.
    context.SetProperty("type", entry.type);
    context.PushResult();
  } // ProcessRecord
} // GetRoleDefinitionBindings
} // ODataProvider

/*
 * Lists SharePoint roles, one row per role: roles for a user, roles for a group, or all roles of
 * the site. Execute sets up a DirectoryBatch that listens on this object and picks the call by
 * which input is non-empty. username wins over groupname, and the site-wide call runs when both
 * are empty. Roles arrive through J, which only queues RoleInfo objects; WriteRole writes them in
 * arrival order after the batch call returns. A BatchException is logged and passed to
 * ThrowUnlessIgnorable. If that returns, roles queued before the failure are still written.
 */
using System;

namespace ODataProvider {
internal class ListRoles : ConnectionCommandBase, IDirectoryListener {
  /// <summary>
  /// Filled by J during the batch call and read afterwards. It is cleared at the start of each
  /// Execute, so roles from an earlier run on the same instance are not written again.
  /// </summary>
  private EventQueue roles = new EventQueue();
  private DirectoryBatch batch;
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    context = args;
    batch = new DirectoryBatch(this);
    SharePointConnectionBuilder.WriteOptionsPrefixed(args, batch);
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      batch.pv("UsePlatformHTTPClient=true");
    }
    this.roles.Clear();
    try {
      // Only the first non-empty input counts. If both username and groupname are given, groupname
      // is ignored.
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("username"))) {
        batch.pz(args.GetVariable("username"));
      } else if (!StringHelper.IsNullOrEmpty(args.GetVariable("groupname"))) {
        batch.pX(args.GetVariable("groupname"));
      } else {
        batch.e();
      }
    } catch(BatchException e) {
      SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,e);
      SharePointConnectionBuilder.ThrowUnlessIgnorable(e);
    }
    // On an ignored failure this runs after the exception logging, so both diagnostics calls
    // happen.
    SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
    // Rows are pushed only here, after the batch call; J never writes output itself.
    for(int i=0;i < this.roles.F();i++) WriteRole((RoleInfo)this.roles.vS(i));
  } // Execute
  public string GetDescription() {
    string t;
    t = ""
+"<mirorel:info desc='Lists all the roles on a SharePoint site or the roles associated with a specified user.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name=username            desc='The login name of the user to return roles for.'/>"
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<output name=ishidden \t          desc='A boolean indicating if the role is hidden or not.' />"
+"<output name=description        desc='A description of the role.' />"
+"<output name=id                 desc='A unique Id for the role. This is assigned by SharePoint and will be populated after calling the ListGroups method.' />"
+"<output name=name               desc='The name of the role.' />"
+"<output name=permissions        desc='A long representing the permissions of the role.' />"
+"<output name=roletype           desc='The type of role.' />"
+"</mirorel:info>";
    return t;
  } // GetDescription

  private void WriteRole(RoleInfo role) {
    // The bool and the long become text by concatenation. Example: isHidden false gives "False",
    // and permissions 15 gives "15".
    context.SetProperty("ishidden",""+role.isHidden);
    context.SetProperty("description",role.description);
    context.SetProperty("id",role.id);
    context.SetProperty("name",role.name);
    context.SetProperty("roletype",role.roleType);
    context.SetProperty("permissions",""+role.permissions);
    context.PushResult();
  } // WriteRole

  public void IL(int code,string message) {
  } // ReportInfo

  /// <summary>
  /// The certificate filter decides whether the server certificate is accepted. Any exception it
  /// throws is swallowed and the certificate is rejected.
  /// </summary>
  public void OnDownloadChunk(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      accept[0]=CertificateFilter.AcceptsCertificate(context,data,accept[0]);
    } catch (Exception) {
      accept[0]=false;
    }
  } // OnDownloadChunk

  public void OnStatusText(string text) {
  } // OnStatusText

  public void xt(string first,string second,string third,string fourth,string fifth) {
  } // OnRecord

  /// <summary>
  /// Only queues the role, so output order matches callback order and nothing is pushed during the
  /// batch call.
  /// </summary>
  public void J(string description,bool isHidden,string id,string name,long permissions,string roleType) {
    RoleInfo role;
    role = new RoleInfo();
    role.description = description;
    role.id = id;
    role.name = name;
    role.isHidden = isHidden;
    role.permissions = permissions;
    role.roleType = roleType;
    this.roles.Add(role);
  } // AddRole

  public void U(string email,string id,bool isDomainGroup,bool isSiteAdmin,string loginName,string name,string notes,string securityId) {
  } // OnItem

} // ListRoles

/// <summary>
/// J assigns all six fields, so these defaults never reach a row built from a callback; a null from
/// the batch stays null.
/// </summary>
internal sealed class RoleInfo {
    public bool isHidden = false;
    public string description = "";
    public string id = "";
    public string name = "";
    public string roleType = "";
    public long permissions = -1;
}

} // ODataProvider

/*
 * Lists SharePoint users, optionally narrowed by group or role, one row per user. Execute adds a
 * UserGroup= option and a UserRole= option to a DirectoryBatch for each non-empty input, then
 * calls batch.X(). Users arrive through the U callback, which only queues them. After the call
 * returns, WriteUser pushes one row per queued user in arrival order. A BatchException is logged
 * and rethrown as ClientException, so a failed call writes no rows. The other listener callbacks
 * are empty except OnDownloadChunk, which runs the certificate check.
 */
using System;

namespace ODataProvider {
internal class ListUsers : ConnectionCommandBase, IDirectoryListener {
  /// <summary>
  /// Filled by U during batch.X() and cleared at the start of every Execute.
  /// </summary>
  EventQueue users = new EventQueue();
  DirectoryBatch batch;
  CommandArguments context;
  public void Execute(CommandArguments args) {
    context = args;
    batch = new DirectoryBatch(this);
    SharePointConnectionBuilder.WriteOptionsPrefixed(args, batch);
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      batch.pv("UsePlatformHTTPClient=true");
    }
    this.users.Clear();
    try {
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("group"))) {
        // Example: group Owners adds the option text "UserGroup=Owners". A group and a role can
        // both be applied in the same run.
        batch.pv("UserGroup="+args.GetVariable("group"));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("role"))) {
        batch.pv("UserRole="+args.GetVariable("role"));
      }
      batch.X();
    } catch(BatchException e) {
      SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,e);
      throw new ClientException(e);
    }
    // Logged only on success, after the catch has rethrown any failure.
    SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
    for(int i=0;i < this.users.F();i++) WriteUser((UserInfo)this.users.vS(i));
  } // Execute
  public string GetDescription() {
    string t;
    t = ""
+"<mirorel:info desc='Lists all the domains on a SharePoint site or the domains associated with a specified user.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input "
+"name=username        desc='The name of the user to return roles for.'/>"
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<output name=id                 desc='A unique Id for the user. This is assigned by SharePoint and will be populated after calling the ListGroups method.' />"
+"<output name=name               desc='The name of the user.' />"
+"<output name=email \t            desc='The email address of the user.' />"
+"<output name=isindomaingroup    desc='A boolean indicating if the user is a domain group.' />"
+"<output name=issiteadmin        desc='A boolean indicating if the user is a site admin.' />"
+"<output name=loginname          desc='The login name of the user.' />"
+"<output name=notes              desc='Optional notes concerning the user.' />"
+"<output name=securityid         desc='The security id (SID) for the user.' />"
+"</mirorel:info>";
    return t;
  } // GetDescription

  /// <summary>
  /// The two booleans become "True" or "False" through concatenation; the string fields go out as
  /// stored.
  /// </summary>
  void WriteUser(UserInfo user) {
    context.SetProperty("id",user.id);
    context.SetProperty("name",user.name);
    context.SetProperty("email",user.email);
    context.SetProperty("loginname",user.loginName);
    context.SetProperty("notes",user.notes);
    context.SetProperty("securityid",user.securityId);
    context.SetProperty("isindomaingroup",""+user.isDomainGroup);
    context.SetProperty("issiteadmin",""+user.isSiteAdmin);
    context.PushResult();
  } // WriteUser

  public void IL(int code,string message) {
  } // ReportInfo

  public void OnDownloadChunk(byte[] data,string url,string name,string contentType,bool[] accept) {
    try {
      // An exception from the filter rejects the certificate; accept[0] returns the decision.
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
  /// Group records are ignored by this command, so only U contributes rows.
  /// </summary>
  public void J(string description,bool flag,string id,string name,long permissions,string type) {
  } // OnGroupRecord

  /// <summary>
  /// Queues a copy of the callback values; nothing is pushed until batch.X() has returned.
  /// </summary>
  public void U(string email,string id,bool isDomainGroup,bool isSiteAdmin,string loginName,string name,string notes,string securityId) {
    UserInfo user = new UserInfo();
    user.email = email;
    user.id = id;
    user.name = name;
    user.loginName = loginName;
    user.notes = notes;
    user.securityId = securityId;
    user.isDomainGroup = isDomainGroup;
    user.isSiteAdmin = isSiteAdmin;
    this.users.Add(user);
  } // AddUser

} // ListUsers

/// <summary>
/// U assigns every field, so these defaults never reach a row built from a callback.
/// </summary>
internal sealed class UserInfo {
    public string id = "";
    public string name = "";
    public string email = "";
    public string loginName = "";
    public string notes = "";
    public string securityId = "";
    public bool isDomainGroup = false;
    public bool isSiteAdmin = false;
} // UserInfo
} // ODataProvider

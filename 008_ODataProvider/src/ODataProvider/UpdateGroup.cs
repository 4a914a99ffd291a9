/*
 * Updates one SharePoint group and writes the group's resulting values as a single row. Execute
 * writes options into a DirectoryBatch and calls batch.Y(). It sets the name, new name,
 * description, owner login, default login and owner type at index 0, each only when the matching
 * input is non-empty, then calls batch.l(). The values are read back from index 0 afterwards. A
 * BatchException is logged and rethrown as ClientException before any row is written. On success,
 * diagnostics are logged after the row is pushed.
 */
using System;

namespace ODataProvider {
internal class UpdateGroup : ConnectionCommandBase {
  private DirectoryBatch batch = null;
  private CommandArguments context;
  public void Execute(CommandArguments args) {
    context = args;
    // Created without a listener, so this command supplies no callbacks to the batch.
    this.batch = new DirectoryBatch();
    SharePointConnectionBuilder.WriteOptionsPrefixed(args,this.batch);
    if (StringHelper.IsGoogleAppEngine()) {
      StringHelper.ApplyCertificateFilter(args,null);
      this.batch.pv("UsePlatformHTTPClient=true");
    }
    try {
      this.batch.Y();
      // Each value is checked with GetVariable but passed from GetVariableAt at index 0; fields
      // whose input is empty are not set here.
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("name"))) {
        this.batch.i(0, args.GetVariableAt("name",0));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("newname"))) {
        this.batch.e(0, args.GetVariableAt("newname",0));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("description"))) {
        this.batch.s(0, args.GetVariableAt("description",0));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("ownerlogin"))) {
        this.batch.O(0, args.GetVariableAt("ownerlogin",0));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("defaultlogin"))) {
        this.batch.r(0, args.GetVariableAt("defaultlogin",0));
      }
      if (!StringHelper.IsNullOrEmpty(args.GetVariable("ownertype"))) {
        // Any ownertype other than "user", compared after ToLower, gives 1. Example: "User" gives
        // 0, while "Group" or "role" give 1.
        if (args.GetVariableAt("ownertype",0).ToLower().Equals("user")) {
          this.batch.u(0, 0);
        }else {
          this.batch.u(0, 1);
        }
      }
      this.batch.l();
    } catch(BatchException e) {
      SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,this.batch,e);
      throw new ClientException(e);
    }
    args.SetProperty("defaultlogin",this.batch.l(0));
    args.SetProperty("description",this.batch.m(0));
    // A null name from the batch is written as an empty string; the other values go out as
    // returned.
    args.SetProperty("name",this.batch.r(0)==null?"":this.batch.r(0));
    args.SetProperty("ownerlogin",this.batch.c(0));
    // A batch.i(0) value of 0 prints User, and any other value prints Group.
    if (0==this.batch.i(0)) {
      args.SetProperty("ownertype","User");
    }else {
      args.SetProperty("ownertype","Group");
    }
    args.PushResult();
    SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,this.batch);
  } // Execute
  public string GetDescription() {
    string description;
    string[] parts = new string[3];
    parts[0] = "<mirorel:info desc='Adds groups to the SharePoint site.'>";
    parts[1] = DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)+SharePointConnectionBuilder.FullInputsSchema;
    parts[2] = "<input "
+"name=name                desc='The name of the group to be updated.' required='true'/>"
+"<input "
+"name=newname             desc='A new name for the group if it is being renamed.'/>"
+"<input "
+"name=description         desc='A description for the group.' />"
+"<input "
+"name=ownerlogin          desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' />"
+"<input "
+"name=ownertype           desc='The type of owner. User or group.' />"
+"<input "
+"name=defaultlogin  \t    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' />"
+"<input "
+"name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"
+"<input "
+"name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"
+"<output name=description        desc='A description of the group.' />"
+"<output name=name               desc='The name of the group.' />"
+"<output name=ownerlogin         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' />"
+"<output name=ownertype          desc='The type of owner. User or group.' />"
+"<output name=defaultlogin \t    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' />"
+"</mirorel:info>";
    // The three parts are joined in order into one XML description string.
    description = string.Concat(parts);
    return description;
  } // GetDescription

} // UpdateGroup
} // ODataProvider

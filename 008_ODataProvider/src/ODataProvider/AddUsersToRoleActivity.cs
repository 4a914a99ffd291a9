/*
 * Adds one or more users to a named role. Options go into a DirectoryBatch that is built with this
 * object as its listener. Each indexed user entry is written, then batch.pm is called once with
 * the role name. The outputs are read at index 0, with the role name echoed back and Result set to
 * "True". A BatchException is logged with diagnostics and rethrown as ClientException. Of the
 * listener methods, only OnResponseData does work.
 */
using System;
namespace ODataProvider{
internal class AddUsersToRoleActivity : ConnectionCommandBase, IDirectoryListener{
private DirectoryBatch batch=null;
private CommandArguments context=null;
public void Execute(CommandArguments args) {
// context must be set before the batch is created, because the certificate callback passes it to
// CertificateFilter.
context=args;
this.batch=new DirectoryBatch(this);
SharePointConnectionBuilder.WriteOptionsPrefixed(args,this.batch);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
this.batch.pv("UsePlatformHTTPClient=true");
}
try{
int index=0;
// loginname bounds the loop. For example, three login names with one name value give a name to
// entry 0 only.
while(index<args.GetVariableIndex("loginname")){
// batch.m() with no arguments runs once for each user, before any of that user's fields.
this.batch.m();
// Here the login name is written before the name, and email and notes follow in that order.
if(args.GetVariableIndex("loginname")>index)this.batch.X(index,args.GetVariableAt("loginname",index));
if(args.GetVariableIndex("name")>index)this.batch.Y(index,args.GetVariableAt("name",index));
if(args.GetVariableIndex("email")>index)this.batch.j(index,args.GetVariableAt("email",index));
if(args.GetVariableIndex("notes")>index)this.batch.m(index,args.GetVariableAt("notes",index));
index++;
}
// The role name is applied once, after every user has been written.
this.batch.pm(args.GetVariable("role"));
}catch(BatchException ex){
SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,ex);
throw new ClientException(ex);
}
args.SetProperty("name",this.batch.pE(0));
args.SetProperty("loginname",this.batch.pk(0));
// Null email, notes and role values become empty strings in the output row; name and loginname
// pass through unchanged.
args.SetProperty("email",this.batch.pH(0)??"");
args.SetProperty("notes",this.batch.pt(0)??"");
args.SetProperty("role",args.GetVariable("role")??"");
args.SetProperty("Result","True");
args.PushResult();
// Diagnostics for the success path are logged only after PushResult.
SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
}
public string GetDescription() {
return "<mirorel:info desc='Adds usres to a group on the SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input name=loginname#         desc='The login name of the user.' required='true' /><input name=name#              desc='The name of the role to be added.'/><input name=email#             desc='The email address of the user.' /><input name=notes#             desc='Optional notes concerning the user.' /><input name=role               desc='The name of the role to add users to.' required='true' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><output name=name              desc='The name of the role to be added.'/><output name=loginname         desc='The login name of the user.' /><output name=email             desc='The email address of the user.' /><output name=notes             desc='Optional notes concerning the user.' /><output name=role              desc='The name of the role to add users to.' /></mirorel:info>";
}
public void IL(int index, string text) {
}
public void xt(string first, string second, string third, string fourth, string fifth) {
}
public void J(string name, bool flag, string first, string second, long number, string third) {
}
/// <summary>
/// Exceptions while checking are swallowed and the certificate is rejected.
/// </summary>
public void OnResponseData(byte[] data,string first,string second,string third,bool[]accepted){
try {
accepted[0]=CertificateFilter.AcceptsCertificate(context,data,accepted[0]);
}catch(System.Exception) {
accepted[0]=false;
}
}
public void OnWarning(string text) {
}
public void U(string first, string second, bool firstFlag, bool secondFlag, string third, string fourth, string fifth, string sixth) {
}}
}

/*
 * Adds one or more users to a named group. Options go into a DirectoryBatch that is built with
 * this object as its listener. Each indexed user entry is written, then batch.pf is called once
 * with the group name. The outputs come from index 0, plus the group name echoed back. A
 * BatchException is logged and rethrown as ClientException. Of the listener methods, only
 * OnResponseData has a body.
 */
using System;
namespace ODataProvider{
internal class AddUsersToGroupActivity : ConnectionCommandBase, IDirectoryListener {
private DirectoryBatch batch=null;
private CommandArguments context=null;
public void Execute(CommandArguments args){
// context is stored before the batch exists, since OnResponseData hands it to CertificateFilter
// during the connection.
context=args;
batch=new DirectoryBatch(this);
SharePointConnectionBuilder.WriteOptionsPrefixed(args,batch);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
batch.pv("UsePlatformHTTPClient=true");
}
try{
int index=0;
// loginname bounds the loop, so each user needs a login name. name, email and notes are written
// only for indexes their own lists reach. With two login names and one email, entry 1 gets no
// email.
while(index<args.GetVariableIndex("loginname")){
// The argument-less batch.m() is called once per user before that user's fields are written.
batch.m();
if(args.GetVariableIndex("name")>index)batch.Y(index,args.GetVariableAt("name",index));
if(args.GetVariableIndex("loginname")>index)batch.X(index,args.GetVariableAt("loginname",index));
if(args.GetVariableIndex("email")>index)batch.j(index,args.GetVariableAt("email",index));
if(args.GetVariableIndex("notes")>index)batch.m(index,args.GetVariableAt("notes",index));
index++;
}
// The group name is passed once, after every user entry.
batch.pf(args.GetVariable("group"));
}catch(BatchException ex){
SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,ex);
throw new ClientException(ex);
}
args.SetProperty("name",batch.pE(0));
args.SetProperty("loginname",batch.pk(0));
// email, notes and the echoed group fall back to empty text when null. name and loginname are set
// as returned.
args.SetProperty("email",batch.pH(0)??"");
args.SetProperty("notes",batch.pt(0)??"");
args.SetProperty("group",args.GetVariable("group")??"");
args.SetProperty("Result","True");
args.PushResult();
// Success diagnostics are logged after the result is pushed. The failure path logs them in the
// catch block instead.
SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
}
public string GetDescription() {
return "<mirorel:info desc='Adds usres to a group on the SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input name=loginname#          desc='The login name of the user.' required='true' /><input name=name#              desc='The name of the role to be added.'/><input name=email#             desc='The email address of the user.' /><input name=notes#             desc='Optional notes concerning the user.' /><input name=group              desc='The name of the group to add users to.' required='true' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><output name=name              desc='The name of the role to be added.'/><output name=loginname         desc='The login name of the user.' /><output name=email             desc='The email address of the user.' /><output name=notes             desc='Optional notes concerning the user.' /><output name=group             desc='The name of the group to add users to.' /></mirorel:info>";
}
public void IL(int index, string text) {
}
public void xt(string first, string second, string third, string fourth, string fifth) {
}
public void J(string name, bool flag, string first, string second, long number, string third) {
}
/// <summary>
/// A failure while checking the certificate is swallowed and the certificate is rejected.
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

/*
 * Writes indexed entries into a DirectoryBatch between a call to batch.h() and a call to
 * batch.j(). Each entry carries a name, description and permissions. A BatchException is logged
 * with diagnostics and rethrown as ClientException. On success only diagnostics are logged; no
 * output row is pushed.
 */
namespace ODataProvider {
internal class ListDomainsActivity : ConnectionCommandBase {
private DirectoryBatch batch=null;
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
// The batch is created without a listener argument, unlike in AddUsersToGroupActivity.
batch=new DirectoryBatch();
SharePointConnectionBuilder.WriteOptionsPrefixed(args,batch);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
batch.pv("UsePlatformHTTPClient=true");
}
try{
// batch.h() with no arguments runs once, before any entry is written.
batch.h();
int index=0;
// The name count bounds the loop. description and permissions are written only for indexes their
// own lists reach.
while(index<args.GetVariableIndex("name")){
if(args.GetVariableIndex("name")>index)batch.c(index,args.GetVariableAt("name",index));
if(args.GetVariableIndex("description")>index)batch.h(index,args.GetVariableAt("description",index));
// Permissions text is converted with StringHelper.ToInt before being written.
if(args.GetVariableIndex("permissions")>index)batch.P(index,StringHelper.ToInt(args.GetVariableAt("permissions",index)));
index++;
}
// batch.j() runs once after all entries, still inside the try block, so its failures are logged
// and wrapped.
batch.j();
}catch(BatchException ex){
SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,ex);
throw new ClientException(ex);
}
SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
}
public string GetDescription() {
return "<mirorel:info desc='Lists all the domains on a SharePoint site or the domains associated with a specified user.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input name=name#               desc='The name of the role to be added.' required='true'/><input name=description#        desc='A description for the role.' /><input name=permissions#        desc='A long representing the permissions for the role.' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><output name=name \t            desc='The name of the role that was added.' /><output name=description        desc='A description for the role.' /><output name=permissions        desc='A long representing the permissions for the role.' /></mirorel:info>";
}}}

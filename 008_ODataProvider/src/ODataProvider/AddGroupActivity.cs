/*
 * Runs one add-group command against a DirectoryBatch. Connection options from the arguments are
 * written into the batch, then each indexed group entry is written, and batch.r() is called once
 * at the end. Fields at index 0 are then copied back as a single output row. A BatchException is
 * logged with diagnostics and rethrown as ClientException, and on success diagnostics are logged
 * after the result is pushed. GetDescription returns the input and output schema text for the same
 * parameter names.
 */
using System;
namespace ODataProvider {
internal class AddGroupActivity : ConnectionCommandBase {
private DirectoryBatch batch=null;
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
batch=new DirectoryBatch();
SharePointConnectionBuilder.WriteOptionsPrefixed(args,batch);
// On Google App Engine, the certificate filter is applied with a null second argument. The batch
// also gets the option string "UsePlatformHTTPClient=true".
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
batch.pv("UsePlatformHTTPClient=true");
}
try{
int index=0;
// The count of indexed "name" values bounds the loop, so every entry is driven by a name. With no
// names the loop is skipped, but batch.r() below still runs.
while(index<args.GetVariableIndex("name")){
batch.Y();
// Each optional value is written only when its own list reaches the current index. For example,
// with three names and one description, entries 1 and 2 get no description instead of reading past
// the end of that list.
if(args.GetVariableIndex("name")>index)batch.i(index,args.GetVariableAt("name",index));
if(args.GetVariableIndex("description")>index)batch.s(index,args.GetVariableAt("description",index));
if(args.GetVariableIndex("ownerlogin")>index)batch.O(index,args.GetVariableAt("ownerlogin",index));
if(args.GetVariableIndex("defaultlogin")>index)batch.r(index,args.GetVariableAt("defaultlogin",index));
if(args.GetVariableIndex("ownertype")>index){
// Owner type is compared after lowercasing. "User" or "USER" gives 0, while "Group" or any other
// text gives 1.
if(args.GetVariableAt("ownertype",index).ToLower().Equals("user"))batch.u(index,0);
else batch.u(index,1);
}
index++;
}
batch.r();
}catch(BatchException ex){
SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args,batch,ex);
throw new ClientException(ex);
}
// Every output is read at index 0, so with several groups the row reflects only that index.
args.SetProperty("defaultlogin",batch.l(0));
args.SetProperty("description",batch.m(0));
// A null name becomes an empty string; the other outputs are set as returned.
args.SetProperty("name",batch.r(0)==null?"":batch.r(0));
args.SetProperty("ownerlogin",batch.c(0));
// The numeric owner type is turned back into text: 0 becomes "User", any other value "Group".
if(batch.i(0)==0)args.SetProperty("ownertype","User");
else args.SetProperty("ownertype","Group");
args.PushResult();
// Diagnostics are logged only after PushResult. On failure they were already logged in the catch
// block, together with the exception.
SharePointConnectionBuilder.LogDiagnosticsPrefixed(args,batch);
}
public string GetDescription() {
return "<mirorel:info desc='Adds groups to the SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input name=name#               desc='The name of the role to be added.' required='true'/><input name=description#        desc='A description for the role.' /><input name=ownerlogin#         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' /><input name=ownertype#          desc='The type of owner. User or group.' /><input name=defaultlogin# \t    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><output name=description        desc='A description of the group.' /><output name=name               desc='The name of the group.' /><output name=ownerlogin         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' /><output name=ownertype          desc='The type of owner. User or group.' /><output name=defaultlogin \t    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' /></mirorel:info>";
}}}

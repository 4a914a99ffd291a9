/*
 * Checks in a document through a DocumentBatch that is built with this object for its callbacks.
 * The item location is built from siteURL, library and remotefile. An optional local file is given
 * first, then three batch calls use parts of that location, and the last one also takes the
 * comment. Any exception is wrapped in ClientException without logging diagnostics. Only
 * WriteFlagged among the callbacks has a body.
 */
using System;
namespace ODataProvider {
internal class CheckInDocumentActivity : ConnectionCommandBase, IJsonFieldWriter{
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
DocumentBatch batch=new DocumentBatch(this);
SharePointConnectionBuilder.WriteBaseOptions(args,batch);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
batch.JP("UsePlatformHTTPClient=true");
}
var comment=args.GetVariable("comment");
var localFile=args.GetVariable("localFile");
// Three parts of this location feed three separate batch calls below, in a fixed order.
var location=SharePointConnectionBuilder.CreateItemLocation(args.GetVariable("siteURL"),args.GetVariable("library"),args.GetVariable("remotefile"));
try {
// batch.N is skipped when no local file is given.
if(!StringHelper.IsNullOrEmpty(localFile))batch.N(localFile);
batch.Js(location.q);
batch.s(location.I);
batch.P(location.a,comment);
args.SetProperty("result","true");
args.PushResultWithMessage("Successfully added the document to document library "+args.GetVariable("library"),null);
}catch(System.Exception ex) {
// Unlike the other steps of this provider, a failure here is not logged with diagnostics before
// being wrapped.
throw new ClientException(ex);
}
}
public string GetDescription() {
return "<mirorel:info description='Check in a document in the specified document library.' >"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+SharePointConnectionBuilder.LibraryInputSchema
+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=localfile      desc='The version of the file you are checking in.'/><input name=comment        desc='The comment of the check in file.' default=''/><input name=remotefile     desc='The name of the file to check in.' req='true'/><output name=result        desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
}
public void WriteOpen(int index, string text) {
}
public void WriteClose(int index, string text) {
}
public void WriteField(string first, string second, string third, string fourth, string fifth, string sixth, string seventh, bool flag) {
}
public void WriteQuery(string first, string second, string third, long number, string fourth, string fifth) {
}
public void SetIndent(int indent) {
}
public void WriteNamed(int index, string text) {
}
/// <summary>
/// A checking error is swallowed and the certificate is rejected.
/// </summary>
public void WriteFlagged(byte[]data,string first,string second,string third,bool[]accepted){
try {
accepted[0]=CertificateFilter.AcceptsCertificate(context,data,accepted[0]);
}catch(System.Exception) {
accepted[0]=false;
}
}
public void WriteLabel(string text) {
}
public void WriteLevel(int level) {
}
public void WriteSized(int index,long size,int count,byte[]data){
}
}}

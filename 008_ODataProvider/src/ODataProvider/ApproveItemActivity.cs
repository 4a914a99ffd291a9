/*
 * Sets the approval status of one list item. The list name and Moderate=True are set on an
 * IOptionWriterPublic. A single row of three fields is then built (ID, _ModerationStatus and
 * _ModerationComments), and writer.na() is called. A BatchException is logged and rethrown as
 * ClientException. On success, result=true is pushed with a message.
 */
using System;
namespace ODataProvider {
internal class ApproveItemActivity : ConnectionCommandBase, IJsonStringWriter{
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
IOptionWriterPublic writer=new IOptionWriterPublic(this);
SharePointConnectionBuilder.WriteOptionsPublic(args,writer);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
writer.Pe("UsePlatformHTTPClient=true");
}
// The list and the Moderate option are set outside the try block, so errors here skip diagnostics
// logging.
writer.X(args.GetVariable("list"));
writer.Pe("Moderate=True");
try {
writer.V();
var row= writer.q()-1;
// The row is sized for three fields, filled at positions 0, 1 and 2 below.
writer.c(row,3);
writer.m(row, 0);
writer.e(row, "ID");
writer.i(row, args.GetVariable("itemid"));
// Status is compared after lowercasing: approved gives "0", rejected "1", pending "2". For any
// other text, field 1 gets its name but no value.
var status=args.GetVariable("status").ToLower();
writer.m(row, 1);
writer.e(row, "_ModerationStatus");
if(status.Equals("approved"))writer.i(row, "0");
else if(status.Equals("rejected"))writer.i(row, "1");
else if(status.Equals("pending"))writer.i(row, "2");
// Missing comments become empty text, and the text is XML-escaped before it is written.
var comments=StringHelper.EscapeXml(StringHelper.IfEmpty(args.GetVariable("comments"),""));
writer.m(row, 2);
writer.e(row, "_ModerationComments");
writer.i(row, comments);
writer.na();
}catch(BatchException ex) {
SharePointConnectionBuilder.LogDiagnosticsWithException(args,writer,ex);
throw new ClientException(ex);
}
SharePointConnectionBuilder.LogDiagnostics(args,writer);
args.SetProperty("result","true");
args.PushResultWithMessage("Successfully performing approval item on "+args.GetVariable("list"),null);
}
public string GetDescription() {
return "<mirorel:info desc='Performing approval of an item/folder in a list on a SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+SharePointConnectionBuilder.ListInputSchema
+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=itemid            desc='The ID of the item to update. This can be obtained by a previous call to the &apos;ListItems&apos; operation.' required=true /><input name=status            desc='The status of the item to update.' default='Approved' values='Approved,Rejected,Pending' required='true' /><input name=comments          desc='The comments of this approval.' /><output name=result           desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
}
public void WriteString(string text) {
}
public void WriteNumbered(int index,string text) {
}
public void WriteTriple(int index,string first,string second,string third) {
}
/// <summary>
/// A failure while checking is swallowed and the certificate is rejected.
/// </summary>
public void WritePacked(byte[]data,string first,string second,string third,bool[]accepted){
try {
accepted[0]=CertificateFilter.AcceptsCertificate(context,data,accepted[0]);
}catch(System.Exception){
accepted[0]=false;
}
}
public void WriteTail(string text) {
}
}}

/*
 * Creates a list and then sets optional properties on it one at a time. An IOptionWriterGc, built
 * with this object for its callbacks, first receives the connection options. writer.u then gets
 * the list name, the description and a numeric template id. Each non-empty property argument is
 * passed to writer.m under its property name, and diagnostics are logged after every call. Any
 * exception is logged and rethrown as ClientException, so properties after the failing call are
 * not attempted. Only WriteBulkFlagged among the callbacks does work.
 */
using System;
namespace ODataProvider {
internal class CreateListActivity : ConnectionCommandBase, IJsonBulkWriter{
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
IOptionWriterGc writer=new IOptionWriterGc(this);
SharePointConnectionBuilder.WriteOptionsGc(args,writer);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
writer.Gc("UsePlatformHTTPClient=true");
}
// The same list name is used for creation and for every property call below.
var listName=args.GetVariable("list");
try {
// GetListTemplateId maps the template name to id text, and BooleanParser.ParseLong turns that text
// into the long passed to writer.u. Creation runs first, before any property is set.
writer.u(listName,args.GetVariable("description"),BooleanParser.ParseLong(SharePointConnectionBuilder.GetListTemplateId(args.GetVariable("template"))));
// Diagnostics are logged after each call instead of once at the end, so every completed step is
// recorded.
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
// Each property value is passed through as given text, with no check against TRUE/FALSE. An empty
// or missing argument skips that property entirely.
if(!StringHelper.IsNullOrEmpty(args.GetVariable("allowmultiresponses"))){
writer.m(listName,"AllowMultiResponses",args.GetVariable("allowmultiresponses"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("direction"))){
// Direction is passed as given text. The schema lists NONE, LTR and RTL as its values.
writer.m(listName,"Direction",args.GetVariable("direction"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("enableassignedtoemail"))){
writer.m(listName,"EnableAssignedToEmail",args.GetVariable("enableassignedtoemail"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("enableattachments"))){
writer.m(listName,"EnableAttachments",args.GetVariable("enableattachments"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
// The property calls run in this fixed order whatever the input order is. For example, if
// EnableModeration throws, the five later properties through ShowUser are not attempted.
if(!StringHelper.IsNullOrEmpty(args.GetVariable("enablemoderation"))){
writer.m(listName,"EnableModeration",args.GetVariable("enablemoderation"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("enableversioning"))){
writer.m(listName,"EnableVersioning",args.GetVariable("enableversioning"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("hidden"))){
writer.m(listName,"Hidden",args.GetVariable("hidden"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("multipledatalist"))){
writer.m(listName,"MultipleDataList",args.GetVariable("multipledatalist"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("ordered"))){
writer.m(listName,"Ordered",args.GetVariable("ordered"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("showuser"))){
writer.m(listName,"ShowUser",args.GetVariable("showuser"));
SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
}
}catch(System.Exception ex) {
// The exception is logged with the writer's diagnostics before being wrapped.
SharePointConnectionBuilder.LogDiagnosticsGcWithException(args,writer,ex);
throw new ClientException(ex);
}
// result=true is set only after creation and every requested property call have finished without
// an exception.
args.SetProperty("result","true");
args.PushResultWithMessage("Successfully created list "+args.GetVariable("list"),null);
}
public string GetDescription() {
// ListTemplateNames is spliced into the template values, so the schema's template list comes from
// the same SharePointConnectionBuilder that maps names to ids.
return "<mirorel:info desc='Creates a list on a SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+SharePointConnectionBuilder.ListInputSchema
+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=template        desc='The name of the template to use for the list creation.' values='"
+SharePointConnectionBuilder.ListTemplateNames
+"' required='true' def='GenericList' /><input name=description    \tdesc='The description of the list to add.' required='true'/><input name='allowmultiresponses'   desc='Set to True to allow multiple responses to the survey.' values='TRUE,FALSE' /><input name='direction'             desc='A string that contains LTR if the reading order is left-to-right, RTL if it is right-to-left, or None.' values='NONE,LTR,RTL'/><input name='enableassignedtoemail' desc='Set to True to enable assigned-to e-mail for the issues list.' values='TRUE,FALSE'/><input name='enableattachments'     desc='Set to True to enable attachments to items in the list. Does not apply to document libraries.' values='TRUE,FALSE'/><input name='enablemoderation'      desc='Set to True to enable Content Approval for the list.' values='TRUE,FALSE'/><input name='enableversioning'      desc='Set to True to enable versioning for the list.' values='TRUE,FALSE'/><input name='hidden'                desc='Set to True to hide the list so that it does not appear on the Documents and Lists page, Quick Launch bar, Modify Site Content page, or Add Column page as an option for lookup fields.' values='TRUE,FALSE'/><input name='multipledatalist'      desc='Set to True to specify that the list in a Meeting Workspace site contains data for multiple meeting instances within the site. ' values='TRUE,FALSE'/><input name='ordered'               desc='Set to True to specify that the option to allow users to reorder items in the list is available on the Edit View page for the list.' values='TRUE,FALSE'/><input name='showuser'              desc='Set to True to specify that names of users are shown in the results of the survey.' values='TRUE,FALSE'/><output name=result        \tdesc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
}
public void WriteRowBulk(string first, string second, string third, bool flag, string fourth) {
}
public void WriteRowSet(string first, string second, string third, string fourth, string fifth){
}
public void WriteRowCounted(string first, string second, string third, string fourth, int count) {
}
public void WriteNumberedBulk(int index, string text) {
}
public void WriteBulk(string name, int start, int length, string first, string second, string third, string fourth, int count, string fifth) {
}
public void WriteBulkPair(string first, string second) {
}
public void WriteBulkQuad(string first, string second, string third, string fourth) {
}
/// <summary>
/// A checking error is swallowed and the certificate is rejected.
/// </summary>
public void WriteBulkFlagged(byte[] data, string first, string second, string third, bool[] accepted) {
try {
accepted[0]=CertificateFilter.AcceptsCertificate(context,data,accepted[0]);
}catch(System.Exception) {
accepted[0]=false;
}
}
public void WriteBulkLabel(string text) {
}
}
}

/*
 * Creates a view on a list through an IOptionWriterBy that is built with this object for its
 * callbacks. The list, view name, fields, default flag, query and type are set, and then
 * writer.X() runs. Values read back from the writer form one output row with result=true. Any
 * exception from that point on is logged with diagnostics and rethrown as ClientException. Only
 * OnResponseData among the callbacks has a body.
 */
using System;
namespace ODataProvider {
internal class AddViewActivity : ConnectionCommandBase, ListViewSink {
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
IOptionWriterBy writer=new IOptionWriterBy(this);
SharePointConnectionBuilder.WriteOptionsBy(args,writer);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
writer.By("UsePlatformHTTPClient=true");
}
// These setters run outside the try block, so an exception here is not logged with diagnostics.
writer.Bg(args.GetVariable("list"));
writer.Bk(args.GetVariable("name"));
writer.Bn(args.GetVariable("fields"));
// isdefault goes through ToBool with false as its second argument.
writer.Bt(StringHelper.ToBool(args.GetVariable("isdefault"),false));
writer.BM(args.GetVariable("query"));
writer.Bo(args.GetVariable("type"));
try {
writer.X();
// Diagnostics are logged before the outputs are read. If reading an output throws, the catch block
// logs again with the exception.
SharePointConnectionBuilder.LogDiagnosticsBy(args,writer);
args.SetProperty("result","true");
args.SetProperty("viewid",writer.O());
args.SetProperty("name",writer.T());
args.SetProperty("list",writer.P());
args.SetProperty("fields",writer.l());
// Concatenating with an empty string turns the returned value into text.
args.SetProperty("isdefault",""+writer.W());
args.SetProperty("query",writer.m());
args.SetProperty("type",writer.q());
// The message names the list from the input argument, not the value read back from the writer.
args.PushResultWithMessage("Successfully added the view to list "+args.GetVariable("list"),null);
}catch(System.Exception ex) {
SharePointConnectionBuilder.LogDiagnosticsByWithException(args,writer,ex);
throw new ClientException(ex);
}
}
public string GetDescription() {
return "<mirorel:info description='Adds a document to the specified document library.' >"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=name             desc='The name of the view.' required='true'/><input name=list             desc='The list to add the view to.' required='true'/><input name=fields           desc='Fields the view exposes.'/><input name=isdefault        desc='Boolean indicating if the view is the default view.' default='false'/><input name=query            desc='A query for the view.'/><input name=type             desc='The type view.' values='CALENDAR, GRID, HTML' default='HTML' /><output name=result          desc='Boolean value indicating whether the operation was successful.' /><output name=viewid          desc='The id of the view.'/><output name=name            desc='The name of the view.' required='true'/><output name=list            desc='The list to add the view to.' required='true'/><output name=fields          desc='Fields the view exposes.'/><output name=isdefault       desc='Boolean indicating if the view is the default view.' default='false'/><output name=query           desc='A query for the view.'/><output name=type            desc='The type view.' values='Calendar, Grid, Html' default='Html'/></mirorel:info>";}
public void IJ(int index,string text){
}
/// <summary>
/// A checking error is swallowed and the certificate is rejected.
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
public void xR(string first, string second, string third, string fourth, bool flag) {
}
}}

/*
 * Adds items to a list through an IOptionWriterPublic that is built with this object for its
 * callbacks. With itemcount set, every row takes its columns from the indexed fieldname list.
 * Without it, a single row is built from paired name and value arguments. After writer.u(),
 * item-count mode returns the SOAP response as one row. Otherwise it returns an affected-row
 * count, then the new item's ID with a success message. Only WritePacked among the interface
 * methods has a body.
 */
using System;
namespace ODataProvider {
internal class AddListItemActivity : ConnectionCommandBase, IJsonStringWriter{
private CommandArguments context=null;
public void Execute(CommandArguments args) {
context=args;
IOptionWriterPublic writer=new IOptionWriterPublic(this);
SharePointConnectionBuilder.WriteOptionsPublic(args,writer);
if(StringHelper.IsGoogleAppEngine()){
StringHelper.ApplyCertificateFilter(args,null);
writer.Pe("UsePlatformHTTPClient=true");
}
try {
writer.X(args.GetVariable("list"));
// ContinueOnError is passed as given text, only when supplied. A failure while setting the list or
// this option is logged and rethrown as ClientException.
if(!StringHelper.IsNullOrEmpty(args.GetVariable("continueonerror")))writer.Pe("ContinueOnError="+args.GetVariable("continueonerror"));
}catch(Exception ex) {
SharePointConnectionBuilder.LogDiagnosticsWithException(args,writer,ex);
throw new ClientException(ex);
}
var nameCount=args.GetVariableIndex("name");
var valueCount=args.GetVariableIndex("value");
// name and value must pair up one to one. For example, three names with two values throw here,
// before the main try block runs.
if(nameCount!=valueCount) {
throw ErrorMessages.CreateError("SharePoint Exception","Your parameter names and values must contain the same number of entries.",new object[0]);
}
try {
if(!StringHelper.IsNullOrEmpty(args.GetVariable("subfolder")))writer.Pe("Subfolder="+args.GetVariable("subfolder"));
if(!StringHelper.IsNullOrEmpty(args.GetVariable("itemcount"))) {
// Item-count mode reads each value from the variable named by the field, at the row's index. For
// example, with fieldname entries Title and Qty and itemcount 2, row 1 takes Title at index 1 and
// Qty at index 1.
var itemCount=StringHelper.ToInt(args.GetVariable("itemcount"));
int row=0;
while(row<itemCount) {
writer.V();
// Every row is given the fieldname count, and the inner loop's bound comes from writer.i(row).
writer.c(row, args.GetVariableIndex("fieldname"));
int field=0;
while(field<(writer.i(row))) {
writer.m(row, field);
var fieldName=args.GetVariableAt("fieldname",field);
writer.e(row,fieldName);
// The format is chosen per field position, so all rows share the same format for a given column.
var fieldValue=SharePointConnectionBuilder.FormatValue(args.GetVariableAt(fieldName,row),args.GetVariableAt("format",field));
writer.i(row, fieldValue);
field=field+1;
}
row=row+1;
  }
} else {
writer.V();
// The single row is addressed as writer.q() minus one.
var lastRow=writer.q()-1;
writer.c(lastRow,valueCount);
int column=0;
while(column<valueCount) {
// Each value uses the format entry at the same position as its name. The schema text gives String
// as the format default.
var columnValue=SharePointConnectionBuilder.FormatValue(args.GetVariableAt("value",column),args.GetVariableAt("format",column));
writer.m(lastRow, column);
writer.e(lastRow, args.GetVariableAt("name",column));
writer.i(lastRow, columnValue);
column=column+1;
  }
}
// ReturnItems=True is set just before writer.u(). The id output below is read from field ows_ID of
// row 0.
writer.Pe("ReturnItems=True");
writer.u();
}catch(BatchException ex) {
SharePointConnectionBuilder.LogDiagnosticsWithException(args,writer,ex);
// Error code 909 is swallowed only in item-count mode, and execution then continues to logging and
// output. Every other error is rethrown after its diagnostics are logged.
if(StringHelper.IsNullOrEmpty(args.GetVariable("itemcount"))||ex.G()!=909)
throw new ClientException(ex);
}
SharePointConnectionBuilder.LogDiagnostics(args,writer);
// Item-count mode pushes one row holding the SOAP response. Single-item mode pushes two rows:
// first @affectedrows=1, then id and result with a message.
if(!StringHelper.IsNullOrEmpty(args.GetVariable("itemcount"))) {
args.SetProperty("soapresponse",writer.Pe("SOAPResponse"));
args.PushResult();
}else {
args.SetProperty("@affectedrows","1");
args.PushResult();
args.SetProperty("id",writer.G(0, "ows_ID"));
args.SetProperty("result","true");
args.PushResultWithMessage("Successfully added items to "+args.GetVariable("list"),null);
}
}
public string GetDescription() {
return "<mirorel:info desc='Adds an item to a list on a SharePoint site.'>"
+DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias)
+SharePointConnectionBuilder.FullInputsSchema
+SharePointConnectionBuilder.ListInputSchema
+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name=name#              desc='The names of the columns to add to the list item.' /><input name=value#             desc='The values of the columns to add to the list item.' /><input name=format#            desc='The format of the field.' def='String'/><input name=subfolder          desc='The subfolder url of the specified list. This must contain the path to the folder which will include the List value. For instance \"/Lists/List1/SubFolder1\".'/><output name=id                desc='ID of the item added.' /><output name=result            desc='Boolean value indicating whether the operation was successful.' /></mirorel:info>";
}
public void WriteString(string text) {
}
public void WriteNumbered(int index,string text) {
}
public void WriteTriple(int index,string first,string second,string third) {
}
/// <summary>
/// Only the certificate callback does work; any failure while checking rejects the
/// certificate.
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

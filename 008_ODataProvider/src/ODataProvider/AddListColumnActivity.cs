/*
 * Adds one column to a named list. Options go into an IOptionWriterGc that is built with this
 * object for its callbacks. A single column row is filled from the arguments, and writer.Gs is
 * called with the list name. Optional settings are written only when their argument is non-empty,
 * and Result "Success" is pushed afterwards. Among the callback methods, only WriteBulkFlagged has
 * a body.
 */
using System;
namespace ODataProvider {
internal class AddListColumnActivity : ConnectionCommandBase, IJsonBulkWriter{
CommandArguments context=null;
public void Execute(CommandArguments args) {
// context must be stored before the writer is created, because the certificate callback passes it
// to CertificateFilter.
context=args;
IOptionWriterGc writer=new IOptionWriterGc(this);
SharePointConnectionBuilder.WriteOptionsGc(args,writer);
var listName=args.GetVariable("list");
var columnName=args.GetVariable("ColumnName");
writer.Y();
// The row index is one less than writer.V(); when that returns 1, the row is 0.
int row=writer.V()-1;
writer.h(row, columnName);
// An empty or missing DisplayName falls back to the column name.
writer.V(row, StringHelper.IsNullOrEmpty(args.GetVariable("DisplayName"))?columnName:args.GetVariable("DisplayName"));
if(!StringHelper.IsNullOrEmpty(args.GetVariable("DefaultValue")))writer.Y(row, args.GetVariable("DefaultValue"));
if(!StringHelper.IsNullOrEmpty(args.GetVariable("ColumnType")))writer.a(row, SharePointConnectionBuilder.MapColumnType(args.GetVariable("ColumnType")));
if(!StringHelper.IsNullOrEmpty(args.GetVariable("MaxLength"))) {
// MaxLength is written only when supplied, and 2000 is passed to ToInt as its second argument.
var maxLength=StringHelper.ToInt(args.GetVariable("MaxLength"),2000);
writer.q(row,maxLength);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("PrimaryKey"))) {
// Each boolean flag is written only when its argument is non-empty, and ToBool receives false as
// its second argument.
var primaryKey=StringHelper.ToBool(args.GetVariable("PrimaryKey"),false);
writer.u(row,primaryKey);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("ReadOnly"))) {
var readOnly=StringHelper.ToBool(args.GetVariable("ReadOnly"),false);
writer.W(row,readOnly);
}
if(!StringHelper.IsNullOrEmpty(args.GetVariable("Required"))) {
var required=StringHelper.ToBool(args.GetVariable("Required"),false);
writer.G(row,required);
}
// writer.nE gets 0 for this row before writer.Gs is called. Nothing in Execute catches exceptions,
// so a failure reaches the caller as thrown and no diagnostics are logged.
writer.nE(row,0);
writer.Gs(listName);
args.SetProperty("Result","Success");
args.PushResult();
}
public string GetDescription() {
string info=
null;
return info;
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
public void WriteBulkFlagged(byte[] data, string first, string second, string third, bool[] accepted) {
try {
// The verdict in accepted[0] goes in and the new verdict comes out. CertificateFilter decides
// using the stored arguments and the certificate bytes, and any exception rejects the certificate.
accepted[0]=CertificateFilter.AcceptsCertificate(context,data,accepted[0]);
}catch(System.Exception) {
accepted[0]=false;
}
}
public void WriteBulkLabel(string text) {
}
public void WriteBulkPair(string first, string second) {
}
public void WriteBulkQuad(string first, string second, string third, string fourth) {
}}
}

/*
 * Deletes one worksheet row by sending a DELETE with protocol version 3.0 to the row's edit link.
 * The link comes from rowlink, or from GetRowEditLink, which pages the worksheet's list feed to
 * the requested row using id or the name and sheetname pair. An If-Match header carries either the
 * etag input or '*'. Only an empty reply counts as success, and any returned text is raised as the
 * error.
 */
using System;

namespace GoogleSheets {
internal class DeleteRow : GoogleSheetsBase, IApiMethod{
public void Execute(IRequestContext context) {
		if(ErrorContext.s()) ErrorContext.OU(context, null);
		Config = context;
String authToken = ((GoogleServiceBase)this).GetAuthToken(context, ServiceName);
string rowLink = context.GetInput("rowlink");
string row = context.GetInput("row");
string name = context.GetInput("name");
string id = context.GetInput("id");
string sheetName = context.GetInput("sheetname");
string rowUrl = "";
// rowlink is used as given. Otherwise row must come with id, or with both name and sheetname.
if( !ErrorContext.fY(rowLink) ) rowUrl = rowLink;
else if( !ErrorContext.fY(row) && (!ErrorContext.fY(id) || ( !ErrorContext.fY(name) && !ErrorContext.fY(sheetName))) ) {

// GetRowEditLink reads the list feed at start-index=row with max-results=1, so row 1 is the first
// data row under the headers. An empty link means the sheet or the row was not found.
rowUrl = GetRowEditLink(context,authToken); 
if (ErrorContext.fY(rowUrl)) 
throw ApiErrorFactory.Create("DeleteRowException", "The specified spreadsheet or worksheet cannot be found.", new object[] {});
}
else throw ApiErrorFactory.Create("DeleteRowException", "You must specify (a) rowlink; (b) row and Id; or (c) row, name, and sheetname.", new object[] {});

ObjectMap headers = new ObjectMap();
// With '*' the delete goes ahead whatever the row's current version. With an etag, the server
// applies the delete only if the row still has that version.
if(ErrorContext.fY(context.GetInput("etag")))
	headers.p("If-Match", "*");
else
	headers.p("If-Match", context.GetInput("etag"));

string response=null;

try{
 // A failure inside the request is rewrapped as ParameterMissingException, so callers see one
 // exception type for both failure paths.
 response = SendRequestWithHeadersVersion(DeleteAction,null, authToken, rowUrl, headers, "3.0");}
catch(ApiException error){ if(!ErrorContext.fY(response)) throw new ParameterMissingException(response); else throw new ParameterMissingException(error);}

// Only an empty reply counts as success; any text that comes back is raised as the error.
if(!ErrorContext.fY(response))
throw new ParameterMissingException(response);
else{
context.AddOutput("success", "true");
context.Log("Row deleted.", null);

}

	}
	
	/// <summary>
	/// Returns the operation descriptor: the shared GoogleServiceBase inputs plus rowlink, row,
	/// etag and the name/id inputs, in one XML string.
	/// </summary>
	public string GetManifest() {
TextBuilder builder = new TextBuilder();
builder.Append("<mirorel:info desc='Delete a row from a Google worksheet. Note that this only works with worksheets containing column headers.'>");
builder.Append( GoogleServiceBase.NamespaceDeclarationXml);
builder.Append(GoogleServiceBase.AuthTokenInputXml);
builder.Append(GoogleServiceBase.EmailInputXml);
builder.Append(GoogleServiceBase.PasswordInputXml);
builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
builder.Append("<input name=name       desc='The spreadsheet name. Not needed if specifying &apos;id&apos; or &apos;rowlink&apos;.' />");
builder.Append("<input name=sheetname  desc='The worksheet name. Not needed if specifying &apos;id&apos; or &apos;rowlink&apos;.' default='sheet1' />");
builder.Append("<input name=id         desc='The ID of the worksheet that you are updating. This can be obtained from the googleSheetListWorksheets operation. Not needed if specifying &apos;id&apos; or &apos;rowlink&apos;. Otherwise, if you know the ID, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; are required.'/>");
builder.Append("<input name=rowlink    desc='The link for the row to be deleted. The can be obtained from the googleSheetQuery operation. If you know rowlink enter it to avoid extra requests to the server. If left empty the &apos;name&apos;, &apos;sheetname&apos; (or &apos;id&apos;) and &apos;row&apos;  are required. '/>");
builder.Append("<input name=etag       desc='The ETag value for the row to be deleted. If provided, this will ensure that the row has not been subsequently updated. This can be obtained from the googleSheetQuery operation.' />");
builder.Append("<input name=row        desc='The row # to be deleted. The column headers cannot be deleted so the first row of data is row 1.' />");
builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
builder.Append("<output name=success   desc='Indicates the success of the operation.' />");
builder.Append("</mirorel:info>");
string manifest = builder.ToString();
return manifest;
	}

public static string OperationName = "deleterow";
}//CLS
}//NMSP

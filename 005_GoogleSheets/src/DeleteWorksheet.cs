/*
 * Removes one worksheet from a spreadsheet. Execute calls FindWorksheetEntry with returnId set to
 * get the worksheet entry's id, rewrites that id into an editable URL, and sends a DELETE with
 * protocol version 3.0 and an If-Match header. An empty reply means success. GetManifest lists the
 * inputs.
 */
using System;

namespace GoogleSheets{
internal class DeleteWorksheet: GoogleSheetsBase, IApiMethod{

public string GetManifest(){

	TextBuilder builder  = new TextBuilder();
builder.Append("<mirorel:info desc='Delete an existing worksheet in a Google spreadsheet.'>");
builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
builder.Append(GoogleServiceBase.AuthTokenInputXml);
builder.Append(GoogleServiceBase.EmailInputXml);
builder.Append(GoogleServiceBase.PasswordInputXml);
builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
builder.Append("<input  name=name       desc='The spreadsheet name. If left blank the feedlink or id is required.' />");
builder.Append("<input  name=feedlink   desc='The feed link of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.' />");
builder.Append("<input  name=id         desc='The ID of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.'/>");
builder.Append("<input  name=worksheet  desc='The name of the worksheet to be deleted.'/>");
builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
builder.Append("<output name=success    desc='Whether the operation was successful or not.' />");

string manifest = builder.ToString();
return  manifest;
}

public void Execute(IRequestContext context){

if(ErrorContext.s()) ErrorContext.OU( context , null);

Config = context;
string authToken = ((GoogleServiceBase)this).GetAuthToken(context, ServiceName);
string worksheetUrl="";
string feedLink = context.GetInput("feedlink");
string id = context.GetInput("id");
string name = context.GetInput("name");

// Any of name, feedlink or id may decide the path; FindWorksheetEntry prefers a feedlink, then
// the id, then the name.
if( !ErrorContext.fY(name) || !ErrorContext.fY(feedLink) || !ErrorContext.fY(id) ){
	// returnId true makes the lookup return the matched entry's id element; the title match is
	// made against the sheetname input.
	worksheetUrl = FindWorksheetEntry(context,authToken,true);
	if (ErrorContext.fY(worksheetUrl)) 
		throw ApiErrorFactory.Create("AddWorksheetException", "The specified spreadsheet or worksheet cannot be found.", new object[] {});
	}
else throw ApiErrorFactory.Create("AddWorksheetException", "The feed link, Id, or name must be specified.", new object[] {});


// The entry id ends in the worksheet key, and /private/full is spliced in before that last
// segment. For example, .../worksheets/k/w becomes .../worksheets/k/private/full/w.
int lastSlash = worksheetUrl.LastIndexOf('/');

worksheetUrl = StringHelper.Substring(worksheetUrl,0,lastSlash) + "/private/full" + StringHelper.Substring(worksheetUrl,lastSlash,worksheetUrl.Length);

ObjectMap headers = new ObjectMap();
// If-Match carries either '*' or the etag input, chosen the same way as in DeleteRow.
if(ErrorContext.fY(context.GetInput("etag")))
	headers.p("If-Match", "*");
else
	headers.p("If-Match", context.GetInput("etag"));

// Unlike DeleteRow, an exception from the request is not caught here and propagates as thrown;
// only a non-empty reply body becomes ParameterMissingException.
string response =  SendRequestWithHeadersVersion(DeleteAction,null, authToken,worksheetUrl, headers, "3.0");

if(!ErrorContext.fY(response))
throw new ParameterMissingException(response);
else{
context.AddOutput("success", "true");
context.Log("Worksheet deleted.", null);

}


}


public static string OperationName =  "sheetaddworksheet"; 

}//cls
}//NAM

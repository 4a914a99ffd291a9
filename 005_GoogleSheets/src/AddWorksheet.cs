/*
 * Adds a worksheet to an existing spreadsheet by posting an Atom entry with a title, row count and
 * column count to the spreadsheet's worksheets feed. The feed URL comes from feedlink, from an id
 * cut down to its last path segment, or from a title lookup through FindContentSource. With none
 * of the three, it fails before any write request is sent. GetManifest lists the inputs this path
 * reads.
 */
using System;

namespace GoogleSheets{
internal class AddWorksheet: GoogleSheetsBase, IApiMethod{
public string GetManifest(){
	TextBuilder builder = new TextBuilder();
builder.Append("<mirorel:info desc='Add a worksheet to an exisitng Google spreadsheet.'>");
builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
builder.Append(GoogleServiceBase.AuthTokenInputXml);
builder.Append(GoogleServiceBase.EmailInputXml);
builder.Append(GoogleServiceBase.PasswordInputXml);
builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
builder.Append("<input  name=name       desc='The spreadsheet name. If left blank the feedlink or id is required.' />");
builder.Append("<input  name=feedlink   desc='The feed link of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.' />");
builder.Append("<input  name=id         desc='The ID of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.'/>");
builder.Append("<input  name=numColumns desc='Indicates the number of columns to be created in the worksheet.' default='10'/>");
builder.Append("<input  name=numRows    desc='Indicates the number of rows to be created in the worksheet. default='10'/>");
builder.Append("<input  name=worksheet  desc='The name for the newly created worksheet.'/>");
builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
builder.Append("<output name=success    desc='Whether the operation was successful or not.' />");
string manifest = builder.ToString();
return  manifest;
}

public void Execute(IRequestContext context){

if(ErrorContext.s()) ErrorContext.OU( context , null);

Config = context;
string authToken = ((GoogleServiceBase)this).GetAuthToken(context, ServiceName);
string feedUrl="";
string feedLink = context.GetInput("feedlink");
string id = context.GetInput("id");
string name = context.GetInput("name");

if( !ErrorContext.fY(feedLink) ) feedUrl = feedLink;
else if(!ErrorContext.fY(id)) feedUrl = GoogleSheetsBase.FeedsBaseUrl + "worksheets/" + StringHelper.SubstringFrom(id, id.LastIndexOf("/") + 1) + "/private/full";
else if( !ErrorContext.fY(name)){
	// Looks up the spreadsheet by exact title and uses its content src as the worksheets feed; an
	// empty result means no title matched.
	feedUrl = FindContentSource(context, authToken);
	if (ErrorContext.fY(feedUrl)) 
		throw ApiErrorFactory.Create("AddWorksheetException", "The specified spreadsheet or worksheet cannot be found.", new object[] {});
}
else throw ApiErrorFactory.Create("AddWorksheetException", "The feed link, Id, or name must be specified.", new object[] {});

string rowCount = context.GetInput("numRows");
string columnCount = context.GetInput("numColumns");
string title = context.GetInput("worksheet");

// numRows and numColumns are copied into the entry as escaped text and are not parsed or
// range-checked here.
string entryXml = BuildWorksheetXml(title,rowCount,columnCount);
string response = this.SendRequestWithVersion(InsertAction, entryXml, authToken, feedUrl, "3.0");
// Success is judged only by the reply beginning with an XML declaration; any other body is raised
// as ParameterMissingException.
if(response.StartsWith("<?xml")){
	RssDataQuery query = null;
	query = new RssDataQuery( context, response);
	context.AddOutput("success", "true");
	context.Log("Worksheet added.", null);
}
else throw new ParameterMissingException(response);
}

public static string OperationName = "sheetaddworksheet";
}//cls
}//NAM

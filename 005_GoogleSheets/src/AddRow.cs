/*
 * Inserts one row into a worksheet through its list feed. Execute picks the target feed URL from
 * listfeed, from a worksheet id rewritten from /worksheets/ to /list/, or from a lookup by
 * spreadsheet and sheet name in the base class. It then gathers the map:* inputs into column/value
 * pairs, posts them as one gsx entry with protocol version 3.0, and returns the new row's edit
 * link. GetManifest describes the same inputs and outputs to the host.
 */
using System;

namespace GoogleSheets{
internal class AddRow: GoogleSheetsBase, IApiMethod{
public void Execute(IRequestContext context){
	
if(ErrorContext.s()) ErrorContext.OU( context, null);
	
Config =context;
// The same token is passed to every request this method makes, including the worksheet lookup
// further down.
string authToken = ((GoogleServiceBase)this).GetAuthToken(context, ServiceName);
string feedUrl = "";
string id = context.GetInput("id");
string name = context.GetInput("name");
string sheetName = context.GetInput("sheetname");
string listFeed = context.GetInput("listfeed");
string feedLink = context.GetInput("feedlink");
	
// listfeed wins over id, and id wins over the name lookup; a listfeed value is posted to exactly
// as given.
if(!ErrorContext.fY(listFeed)) feedUrl = listFeed;
else if(! ErrorContext.fY(id)) feedUrl = id.Replace("/worksheets/", "/list/") + "/private/full";
else {
// This branch is reached only when neither listfeed nor id decided the URL, so sheetname is needed
// together with name or feedlink; FindWorksheetEntry reads feedlink and name from the context
// itself.
if(ErrorContext.fY(sheetName) || (ErrorContext.fY(name) && ErrorContext.fY(feedLink)))
throw ApiErrorFactory.Create("AddRowException", "You must specify (a) listfeed, (b) row Id, (c) Id, (d) both the name and sheetname, or (e) sheetname and feedlink.", new object[] {});

// The two-argument GetAuthToken overload in GoogleSheetsBase returns the matching worksheet's
// content src (FindWorksheetEntry with returnId false), which serves here as the row feed; an
// empty result means no title matched.
feedUrl = GetAuthToken(context, authToken); 
if (ErrorContext.fY(feedUrl)) 
throw ApiErrorFactory.Create("AddRowException", "The specified spreadsheet or worksheet cannot be found.", new object[] {});
}

ObjectMap values = new ObjectMap();

// Each map:X input holds a column name, and the value comes from the input named X. For example,
// map:price = 'Price' with price = '9' gives column 'price' (lowercased) and value '9'.
string[] mapNames = context.GetInputItem().GetNamesLike("map:*");
bool allEmpty = true;
for(int index = 0;index<mapNames.Length;index++) {

	string column = context.GetInput(mapNames[index]).ToLower();
	if(column.Equals("_id")) { column = "id";}
	string value = context.GetInput(mapNames[index].Substring(4));
	if ( ! ErrorContext.fY(value)) allEmpty = false;	
values.p(column, value);
}

// This also throws when there are no map:* inputs at all, because allEmpty starts true and the
// loop never runs.
if(allEmpty) throw ApiErrorFactory.Create("AddRowException", "You cannot insert a row of empty data into a spreadsheet.", new object[] {});
// The values map becomes one Atom entry with one gsx element per column.
string entryXml = BuildRowEntryXml(values);
string response = this.SendRequestWithVersion(InsertAction, entryXml, authToken, feedUrl, "3.0");
// A reply that begins with an XML declaration counts as success; any other body is raised inside
// ParameterMissingException.
if(response.StartsWith("<?xml")){
	RssDataQuery query=null;
	query = new RssDataQuery( context, response);
	// rowlink is the entry's edit link, the same kind of link DeleteRow takes as its rowlink
	// input.
	context.AddOutput("rowlink", query.GetValue("/entry/link[@rel='edit']","href"));
	context.AddOutput("success", "true");
	context.Log("Row added.", null);
}
else throw new ParameterMissingException(response);
}


/// <summary>
/// Returns the descriptor as one XML string: the shared auth and proxy inputs from
/// GoogleServiceBase, followed by this operation's own inputs and outputs.
/// </summary>
public string GetManifest(){
TextBuilder builder  = new TextBuilder();
builder.Append("<mirorel:info desc='Add a new row to a Google worksheet. Note that this only works with worksheets containing column headers.'>");
builder.Append( GoogleServiceBase.NamespaceDeclarationXml);
builder.Append(GoogleServiceBase.AuthTokenInputXml);
builder.Append(GoogleServiceBase.EmailInputXml);
builder.Append(GoogleServiceBase.PasswordInputXml);
builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
builder.Append("<input name=name         desc='The spreadsheet name. Required if id and listfeed are not specified.' />");
builder.Append("<input name=sheetname    desc='The worksheet name. Required if id and listfeed are not specified.' default='sheet1' />");
builder.Append("<input name=id           desc='The ID of the worksheet that you are updating. This can be obtained from the googleSheetListWorksheets operation. If you know the ID, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; or listfeed are required.'/>");
builder.Append("<input name=listfeed     desc='The listfeed of the worksheet that you are updating. This can be obtained from the googleSheetListWorksheets operation. If you know the listfeed, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; or id are required.'/>");
builder.Append("<input name=map:*        desc='The column values to add.' required=true />");
builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
builder.Append("<output name=rowlink     desc='The link for the new row. This can be used for updating/deleting the row.'/>");
builder.Append("<output name=success     desc='Indicates the success of the operation.' />");
builder.Append("</mirorel:info>");
string manifest = builder.ToString();
return manifest;
}

public static string OperationName = "sheetaddrow";

}//cls
}//NAM

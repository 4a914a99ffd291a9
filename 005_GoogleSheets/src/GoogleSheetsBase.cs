/*
 * Shared lookups and XML builders for the Sheets operations, all working against feeds under
 * FeedsBaseUrl. The lookups chain by title: FindContentSource scans the spreadsheets feed for the
 * name input, FindWorksheetEntry scans that spreadsheet's worksheets feed for sheetname, and
 * GetRowEditLink builds on that to page the list feed to one row. Each scan keeps the last entry
 * whose title matches exactly and returns an empty string when none matches, leaving the caller to
 * raise its own error. The Build methods turn inputs into Atom entries or a batch feed, and the
 * cell-name helpers convert between letter columns and numbers. LoadWorksheetInfo also fills
 * RowCount, ColumnCount and EditUrl, so those fields mean something only after it has run on this
 * instance.
 */
using System;

namespace GoogleSheets{
internal class GoogleSheetsBase : GoogleServiceBase{

/// <summary>
/// Fetches the whole spreadsheets feed and returns the content src of the entry whose title equals
/// the name input; String.Equals is case-sensitive, and with several matches the last one wins.
/// </summary>
protected internal string FindContentSource(IRequestContext context,string authToken){

string name = context.GetInput("name");
//http://stackoverflow.com/questions/3058076/how-to-get-all-libraries-by-google-doc-documents-list-feed
string url = FeedsBaseUrl + "spreadsheets/private/full";
string response = this.SendRequestWithVersion(GetAction, null, authToken, url, "3.0");

string source = "";
RssDataQuery query = new RssDataQuery(context, response);
// The loop runs from 1 to count because XPath positions start at 1.
int count = query.CountPaths("/feed/entry");
for(int index = 1; index<=count; index++){
	string title = query.GetValue("/feed/entry[" + index+ "]/title",null);
	if( title.Equals(name) ) source = query.GetValue("/feed/entry[" + index+ "]/content","src");
}
return source;

}

/// <summary>
/// Returns the worksheet's content src from FindWorksheetEntry with returnId false. AddRow posts
/// rows to that URL, and GetRowEditLink pages through it.
/// </summary>
protected internal string GetAuthToken(IRequestContext context,string authToken){

string worksheetUrl = FindWorksheetEntry(context,authToken,false);

return worksheetUrl;
}

protected internal string FindWorksheetEntry(IRequestContext context,string authToken,bool returnId){

string feedUrl = ErrorContext.YI(context.GetInput("feedlink"),"");
string id = context.GetInput("id");
// A blank feedlink falls back to the spreadsheet id, then to a lookup by spreadsheet name; if that
// also finds nothing, the empty result goes back so the caller can raise its own "not found" error.
// Only DeleteWorksheet (returnId) takes id as a spreadsheet id; for the row operations it names a
// worksheet.
if ( returnId && ErrorContext.fY(feedUrl) && !ErrorContext.fY(id)) feedUrl = FeedsBaseUrl + "worksheets/" + StringHelper.SubstringFrom(id, id.LastIndexOf("/") + 1) + "/private/full";
if ( ErrorContext.fY(feedUrl)) { feedUrl = FindContentSource(context,authToken); if ( ErrorContext.fY(feedUrl)) { return feedUrl;}}

string response = this.SendRequestWithVersion(GetAction, null, authToken, feedUrl, "3.0");
string result = "";
string sheetName = context.GetInput("sheetname");

RssDataQuery query = new RssDataQuery(context, response);
int count = query.CountPaths("/feed/entry");
for(int index = 1; index<=count; index++){
	string title = query.GetValue("/feed/entry[" + index+ "]/title",null);
	// The else belongs to the inner if, so a title that does not match leaves result untouched.
	// returnId selects the entry's id element; otherwise the content src is taken.
	if( title.Equals(sheetName) ) 
		if(returnId) result = query.GetValue("/feed/entry[" + index+ "]/id",null);
		else result = query.GetValue("/feed/entry[" + index+ "]/content", "src");
}
return result;
}

/// <summary>
/// Finds the sheetname entry in the spreadsheet's worksheets feed and returns its cells feed link.
/// As a side effect it stores that entry's row count, column count and edit link in the instance
/// fields; with no match, those fields keep whatever they held before.
/// </summary>
protected internal string LoadWorksheetInfo(IRequestContext context,string authToken){

string feedUrl = ErrorContext.YI(context.GetInput("feedlink"),"");
if ( ErrorContext.fY(feedUrl)) { feedUrl = FindContentSource(context,authToken); if ( ErrorContext.fY(feedUrl)) { return feedUrl;}}

string response= this.SendRequestWithVersion(GetAction, null, authToken, feedUrl, "3.0");
string cellsFeed = "";
string sheetName = context.GetInput("sheetname");

RssDataQuery query = new RssDataQuery(context, response);
int count= query.CountPaths("/feed/entry");
for(int index = 1; index<=count; index++){
	string title = query.GetValue("/feed/entry[" + index+ "]/title",null);
	if( title.Equals(sheetName) ) { 
		cellsFeed = query.GetValue("/feed/entry[" + index+ "]/link[@rel='http://schemas.google.com/spreadsheets/2006#cellsfeed']","href");
		RowCount = query.GetValue("/feed/entry[" + index+ "]/gs:rowCount",null);
		ColumnCount = query.GetValue("/feed/entry[" + index+ "]/gs:colCount",null);
		EditUrl = query.GetValue("/feed/entry[" + index+ "]/link[@rel='edit']","href");
	}
}
return cellsFeed;
}

protected internal string GetRowEditLink(IRequestContext context,string authToken){

string id = context.GetInput("id");
string listUrl = "";

if ( ErrorContext.fY(id)) { listUrl = GetAuthToken(context,authToken);}
else { listUrl = id.Replace("/worksheets/", "/list/") + "/private/full"; }

string editLink = "";
// start-index counts data rows from 1, and max-results=1 limits the reply to that one row. This
// request goes through SendRequest with no protocol version, unlike the other lookups.
listUrl = listUrl + "?start-index="+  context.GetInput("row") + "&max-results=1&orderby="; 
string response = this.SendRequest(GetAction, null, authToken, listUrl);
RssDataQuery query = new RssDataQuery(context, response);
int count = query.CountPaths("/feed/entry");
// If no entry comes back, editLink stays empty and the caller reports the row as not found.
for(int index = 1; index<=count; index++){
	editLink = query.GetValue("/feed/entry[" + index+ "]/link[@rel='edit']","href");
}

return editLink;
}

/// <summary>
/// Writes one list-feed entry with a gsx element per map key, holding the value's ToString() and
/// following the map's key order. For example, price→9 gives &lt;gsx:price&gt;9&lt;/gsx:price&gt;.
/// </summary>
public string BuildRowEntryXml(ObjectMap values){

TextBuilder builder = new TextBuilder();
builder.Append("<?xml version='1.0' encoding='UTF-8'?>");
builder.Append("<entry  xmlns='"+AtomNamespace+"' xmlns:gsx='"+ExtendedNamespace+"'>");
KeyEnumerator keys = values.F();
while ( keys.HasMoreElements() ){
	string key = (string)keys.NextElement();
	// ErrorContext.EscapeXml is applied to both the element name and the value before they go into the
	// XML.
	builder.Append("<gsx:"+ ErrorContext.EscapeXml(key)+">"+ErrorContext.EscapeXml(values.O(key).ToString())+"</gsx:"+ErrorContext.EscapeXml(key)+">");
	}
builder.Append("</entry>");

string xml = builder.ToString();

return xml;
}

/// <summary>
/// Builds a single-cell update entry whose id and edit link are both cellUrl, with a gs:cell
/// element carrying row, col and inputValue.
/// </summary>
public string BuildCellEntryXml(string cellUrl,string column,string row, string inputValue){

TextBuilder builder = new TextBuilder();

builder.Append("<?xml version='1.0' encoding='UTF-8'?>");
builder.Append("<entry  xmlns='"+AtomNamespace+"' xmlns:gs='"+SpreadsheetsNamespace+"'>\n");

builder.Append("<id>");
builder.Append(ErrorContext.EscapeXml(cellUrl));
builder.Append("</id>\n");

builder.Append("<link rel=\"edit\" type=\"application/atom+xml\" href=\"" + ErrorContext.EscapeXml(cellUrl)+ "\"/>\n");

builder.Append("<gs:cell row='" + ErrorContext.EscapeXml(row) + "' col='" + ErrorContext.EscapeXml(column) + "' inputValue='"+ ErrorContext.EscapeXml(inputValue) + "'/>\n");
builder.Append("</entry>\n");


string xml = builder.ToString();

return xml;
}

/// <summary>
/// Wraps one update operation per cell in a batch feed, and each cell map must hold string row, col
/// and value entries. Row 3, col 2 gives the cell URL feedUrl + /R3C2 and the batch id 'Row3
/// Column2'.
/// </summary>
public string BuildBatchFeedXml(string feedUrl,ObjectList cells){

TextBuilder builder = new TextBuilder();
builder.Append("<?xml version='1.0' encoding='UTF-8'?>");
builder.Append("<feed xmlns='"+AtomNamespace + "' xmlns:batch='"+BatchNamespace + "' xmlns:gs='"+SpreadsheetsNamespace + "'>");
builder.Append("<id>");
builder.Append(ErrorContext.EscapeXml(feedUrl));



builder.Append("</id>");
for(int index=0; index<cells.R();index++){
	ObjectMap cell = (ObjectMap)cells.s(index);
	string row = (string)cell.O("row");
	string column = (string)cell.O("col");
	string value = (string)cell.O("value");

	string cellUrl = feedUrl + "/R" + row + "C" + column;

	builder.Append("<entry>");

	builder.Append("<batch:id>Row"+row + " Column" + column + "</batch:id>");
	builder.Append("<batch:operation type=\"update\"/>");
	builder.Append("<id>");
	builder.Append(ErrorContext.EscapeXml(cellUrl));
	builder.Append("</id>");
	builder.Append("<link rel=\"edit\" type=\"application/atom+xml\" href=\"");
	builder.Append(ErrorContext.EscapeXml(cellUrl));
	builder.Append("\"/>");
	// Unlike the cell URL and value, row and col are written here without passing through
	// ErrorContext.EscapeXml.
	builder.Append("<gs:cell row='" + row + "' col='" +  column + "' inputValue='"+ ErrorContext.EscapeXml(value) + "'/>\n");
	builder.Append("</entry>");
}
builder.Append("</feed>");
string xml = builder.ToString();

return xml;
}

/// <summary>
/// Entry for a new worksheet; the row and column counts are written as escaped text without being
/// checked as numbers.
/// </summary>
public string BuildWorksheetXml(string title,string rowCount,string columnCount){

TextBuilder builder = new TextBuilder();
builder.Append("<entry xmlns=\"http://www.w3.org/2005/Atom\" xmlns:gs=\"http://schemas.google.com/spreadsheets/2006\">");
if( ! ErrorContext.fY(title))
	builder.Append("<title>" + ErrorContext.EscapeXml(title) + "</title>");

builder.Append("<gs:rowCount>" + ErrorContext.EscapeXml(rowCount) + "</gs:rowCount>");
builder.Append("<gs:colCount>" + ErrorContext.EscapeXml(columnCount) + "</gs:colCount>");
builder.Append("</entry>");
string xml = builder.ToString();
return xml;
}

/// <summary>
/// Keeps every digit of the cell name in order, so 'B12' gives 12. A name with no digits leaves an
/// empty string, which int.Parse rejects with a FormatException.
/// </summary>
public  int ParseRowNumber(char[] cellName){
string digits = "";
for(int index = 0; index < cellName.Length;index++){
	if(char.IsDigit(cellName[index])) digits+=cellName[index];
	}
int row =  int.Parse(digits);
return row;
}

/// <summary>
/// Reads the letters as a base-26 number with A=1 (char code minus 64), ignoring digits. For
/// example, 'AB12' gives 1*26 + 2 = 28, a 1-based column.
/// </summary>
public  int ColumnLettersToIndex(char[] cellName){
int[] letterValues = new int[cellName.Length];
int total= 0; int letterCount= 0;
for(int index = 0; index < cellName.Length; index++)
	if(char.IsLetter(cellName[index])){ letterValues[letterCount] =cellName[index] - 64 ; letterCount++;  }

for(int index = 0; index < letterCount;index++)
  total += letterValues[index] * (int)System.Math.Pow(26, letterCount- (index+1));
int column = total;

return column;	
}

/// <summary>
/// Converts the other way but takes a 0-based index, incremented first. So 0 gives 'A' and 25 gives
/// 'Z'; 27 becomes 28, which yields 'B' and then 'A' prepended, giving 'AB'. A negative index gives
/// an empty string.
/// </summary>
public string ColumnIndexToLetters(int index) {
    System.Text.StringBuilder letters = new System.Text.StringBuilder();
    index++;
    while (index > 0) {
        letters.Insert(0, (char)('A' + (index - 1) % 26));
        index = (index - 1) / 26;
    }

	string column = letters.ToString();
	return column;
}

    /// <summary>
    /// Set by LoadWorksheetInfo from the matched entry's gs:rowCount, gs:colCount and edit link,
    /// and null until then.
    /// </summary>
    public string RowCount = null;
    public string ColumnCount = null;
    public string EditUrl = null;
    /// <summary>
    /// Namespace URIs that the Build methods bind to the default, gsx, gs and batch prefixes.
    /// </summary>
    public static string AtomNamespace = "http://www.w3.org/2005/Atom";
    public static string ExtendedNamespace = "http://schemas.google.com/spreadsheets/2006/extended";
    public static string SpreadsheetsNamespace = "http://schemas.google.com/spreadsheets/2006";
    public static string BatchNamespace = "http://schemas.google.com/gdata/batch";
    public static string GsxNamespaceDeclaration = "<ns prefix='gsx' name='http://www.vendor.example/ns?GoogleOpsEx/v2/' />";
    /// <summary>
    /// Root of the URLs built here: FindContentSource appends spreadsheets/private/full, and the
    /// id-based paths append worksheets/&lt;key&gt;/private/full.
    /// </summary>
    public static string FeedsBaseUrl = "https://spreadsheets.google.com/feeds/";
    public static string ServiceName = "wise";
}//CLS
}//NMSP

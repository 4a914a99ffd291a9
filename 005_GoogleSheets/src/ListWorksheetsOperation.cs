/*
 * Lists the worksheets of one spreadsheet. Execute first picks the worksheets feed URL from the
 * inputs, trying feedlink, then id, then name (resolved through FindContentSource), and throws a
 * ListWorksheetsException when none can be used. It then sends one GET with protocol version 3.0.
 * As in the spreadsheet listing, it walks the feed's children and adds a group of outputs for each
 * entry element: worksheet id, name, list and cells feed links, row and column counts, and further
 * links. The id and cellsfeed outputs match inputs that RangeOperation accepts for locating a
 * worksheet.
 */
using System;

namespace GoogleSheets {
  internal class ListWorksheetsOperation : GoogleSheetsBase, IApiMethod {
    

    // NOTE: key = "sheetlistworksheets"
    public static string OperationName = "sheetlistworksheets";


    public void Execute(IRequestContext xml) {
      if (ErrorContext.s()) ErrorContext.OU(xml, null);
      agt = xml;

      // connection name
      string connName = ((GoogleServiceBase)this).GetAuthToken(xml, GoogleSheetsBase.ServiceName);
     
      // inputs
      string feedLink = xml.GetInput("feedlink");
      string id = xml.GetInput("id");
      string name = xml.GetInput("name");

      // determine proper feed link
      // feed link is prioritized by given order
      string feedName;

      // The order decides the result: a feedlink that passes the fY test is used as-is, even when
      // id or name are also given.
      if (!ErrorContext.fY(feedLink)) {
        feedName = feedLink;
      } else if (!ErrorContext.fY(id)) {
        // If id has no '/', LastIndexOf gives -1 and the cut starts at 0, so the whole id is used.
        // Otherwise the cut starts just after the last '/', and that piece is placed between
        // worksheets/ and /private/full.
        feedName = GoogleSheetsBase.FeedsBaseUrl + "worksheets/" + StringHelper.SubstringFrom(id, id.LastIndexOf("/") + 1) + "/private/full";
      } else if (!ErrorContext.fY(name)) {
        // The lookup gets the whole request context and the connection name. Its result goes
        // through the same fY test, and a result that fails it is reported as not found rather
        // than requested.
        feedName = FindContentSource(xml, connName);
        if (ErrorContext.fY(feedName))
          throw ApiErrorFactory.Create("ListWorksheetsException", "The specified spreadsheet or worksheet cannot be found.");
      } else {
        throw ApiErrorFactory.Create("ListWorksheetsException", "The feed link, Id, or name must be specified.");
      }


      // make request and parse the response
      string str = SendRequestWithVersion(GoogleServiceBase.GetAction, null, connName, feedName, "3.0");

      RssDataQuery hashUt = new RssDataQuery(xml, str);

      string entryPath = "/feed/entry";
      int index = 0;

      int count = 1;
      while (count <= hashUt.GetChildCount()) {
        // Same walk as the spreadsheet listing: only entry children advance index, keeping
        // /feed/entry[index] aligned with the child at count - 1.
        if (hashUt.GetNodeLocalName(count - 1).ToLower().Equals("entry")) {
          index++;

          string sheetName = hashUt.GetValue(entryPath + "[" + index + "]/title", null);
          // Reusing id overwrites the input value; the input is not read again once feedName is
          // built.
          id = hashUt.GetValue(entryPath + "[" + index + "]/id", null);

          xml.AddOutput("id", id);
          // The worksheet id also serves as rss:guid for the entry.
          xml.AddOutput("rss:guid", id);
          xml.AddOutput("sheetname", sheetName);
          xml.AddOutput("listfeed", hashUt.GetValue(entryPath + "[" + index + "]/content", "src"));
          // The cells feed is the link whose rel is the spreadsheets cellsfeed schema URI.
          // RangeOperation takes this value as its cellsfeed input and requests it directly.
          xml.AddOutput("cellsfeed", hashUt.GetValue(entryPath + "[" + index + "]/link[@rel='http://schemas.google.com/spreadsheets/2006#cellsfeed']", "href"));
          xml.AddOutput("updated", hashUt.GetValue(entryPath + "[" + index + "]/updated", null));
          xml.AddOutput("rowcount", hashUt.GetValue(entryPath + "[" + index + "]/gs:rowCount", null));
          xml.AddOutput("colcount", hashUt.GetValue(entryPath + "[" + index + "]/gs:colCount", null));
          xml.AddOutput("visapilink", hashUt.GetValue(entryPath + "[" + index + "]/link[@rel='http://schemas.google.com/visualization/2008#visualizationApi']", "href"));
          xml.AddOutput("editlink", hashUt.GetValue(entryPath + "[" + index + "]/link[@rel='edit']", "href"));

          // Logs the entry's position among entries (1, 2, ...) together with the worksheet name.
          xml.Log("Google worksheet #" + index, sheetName);
        }
        hashUt.SetCurrentPath("//");

        count++;
      }
    }

    /// <summary>
    /// Inputs accepted here are name, feedlink and id plus the shared auth fragments; output
    /// elements describe what Execute adds for each worksheet entry.
    /// </summary>
    public string Describe()
    {
      TextBuilder xmlOutput = new TextBuilder();
      xmlOutput.Append("<mirorel:info desc='List the worksheets in a Google spreadsheet.'>");
      xmlOutput.Append(GoogleServiceBase.NamespaceDeclarationXml);
      xmlOutput.Append(GoogleServiceBase.AuthTokenInputXml);
      xmlOutput.Append(GoogleServiceBase.EmailInputXml);
      xmlOutput.Append(GoogleServiceBase.PasswordInputXml);
      xmlOutput.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
      xmlOutput.Append("<input  name=name           desc='The spreadsheet name. If left blank the feedlink or id is required.' />");
      xmlOutput.Append("<input  name=feedlink       desc='The feed link of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.' />");
      xmlOutput.Append("<input  name=id             desc='The ID of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.'/>");
      xmlOutput.Append(GoogleServiceBase.ShareAuthTokenInputXml);
      xmlOutput.Append("<output name=colcount       desc='Indicates the number of columns in the worksheet, including columns that contain only empty cells.'/>");
      xmlOutput.Append("<output name=id             desc='The ID of the worksheet.' />");
      xmlOutput.Append("<output name=rowcount       desc='Indicates the number of total rows in the worksheet, including rows that contain only empty cells.'/>");
      xmlOutput.Append("<output name=sheetname      desc='The name of the worksheet.'/>");
      xmlOutput.Append("<output name=updated        desc='The date and time the worksheet was last updated.'/>");
      xmlOutput.Append("<output name=listfeed       desc='The list feed link of the worksheet.'/>");
      xmlOutput.Append("<output name=cellsfeed      desc='The cells feed link of the worksheet.'/>");
      xmlOutput.Append("<output name=visfeedlink    desc='The Google visualization API link for the worksheet.'/>");
      xmlOutput.Append("<output name=editlink       desc='The edit URL of the worksheet contained within the spreadsheet.'/>");
      xmlOutput.Append("</mirorel:info>");

      string returnStr = xmlOutput.ToString();
      return returnStr;
    }
  }
}

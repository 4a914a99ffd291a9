/*
 * Lists the spreadsheets in the account behind the auth token. Execute sends one GET with protocol
 * version 3.0 to the spreadsheets/private/full feed. It then walks the feed's top-level children,
 * and for each entry element adds one group of outputs to the request context: links, author, id,
 * content source, title and update time. Describe returns the descriptor XML naming the accepted
 * inputs and the produced outputs.
 */
using System;
namespace GoogleSheets {
  internal class ListSpreadsheetsOperation : GoogleSheetsBase, IApiMethod {

    public void Execute(IRequestContext xml) {

      if (ErrorContext.s()) ErrorContext.OU(xml, null);
      agt = xml;
      string connName = ((GoogleServiceBase)this).GetAuthToken(xml, GoogleSheetsBase.ServiceName);
      string feedName = GoogleSheetsBase.FeedsBaseUrl + "spreadsheets/private/full";

      string str = SendRequestWithVersion(GoogleServiceBase.GetAction, null, connName, feedName, "3.0");
      RssDataQuery hashUt = new RssDataQuery(xml, str);

      // index counts only entry children, so the 1-based path /feed/entry[index] points at the
      // entry just found even when other child elements are interleaved with the entries.
      int index = 0;
      string entryPath = "/feed/entry";
      
      int count = 1;
      // count is 1-based for the loop, but GetNodeLocalName takes a 0-based position, hence count
      // - 1. GetChildCount is called again on each pass, after SetCurrentPath has put the query
      // back at //.
      while (count <= hashUt.GetChildCount()) {
        if (hashUt.GetNodeLocalName(count - 1).ToLower().Equals("entry")) {
          index++;

          string title = hashUt.GetValue(entryPath + "[" + index + "]/title", null);
          string link = hashUt.GetValue(entryPath + "[" + index + "]/link[@rel='alternate']", "href");
          string id = hashUt.GetValue(entryPath + "[" + index + "]/id", null);

          // The alternate link is emitted under three names, rss:link, rss:guid and weblink, so
          // each entry's output group carries it three times.
          xml.AddOutput("rss:link", link);
          xml.AddOutput("rss:guid", link);
          xml.AddOutput("weblink", link);
          xml.AddOutput("author_name", hashUt.GetValue(entryPath + "[" + index + "]/author/name", null));
          xml.AddOutput("author_email", hashUt.GetValue(entryPath + "[" + index + "]/author/email", null));
          xml.AddOutput("id", id);
          // feedlink is the src attribute of content; ListWorksheetsOperation accepts this value
          // as its feedlink input and uses it unchanged.
          xml.AddOutput("feedlink", hashUt.GetValue(entryPath + "[" + index + "]/content", "src"));
          xml.AddOutput("name", title);
          xml.AddOutput("updated", hashUt.GetValue(entryPath + "[" + index + "]/updated", null));
          xml.Log("Google spreadsheet " + title, null);
        }
        hashUt.SetCurrentPath("//");

        count++;
      }
    }

    // NOTE: key = "sheetlistspreadsheets"
    public static string OperationName = "sheetlistspreadsheets";


    /// <summary>
    /// Shared GoogleServiceBase fragments supply the namespace, auth, credential, proxy and
    /// share-token parts; the output elements name values that Execute adds.
    /// </summary>
    public string Describe()
    {
      TextBuilder xmlOutput = new TextBuilder();
      xmlOutput.Append("<mirorel:info desc='List the spreadsheets in a Google Spreadsheets account.'>");
      xmlOutput.Append(GoogleServiceBase.NamespaceDeclarationXml);
      xmlOutput.Append(GoogleServiceBase.AuthTokenInputXml);
      xmlOutput.Append(GoogleServiceBase.EmailInputXml);
      xmlOutput.Append(GoogleServiceBase.PasswordInputXml);
      xmlOutput.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
      xmlOutput.Append(GoogleServiceBase.ShareAuthTokenInputXml);
      xmlOutput.Append("<output name=author_email  desc='The email of the author of this spreadsheet.'/>");
      xmlOutput.Append("<output name=author_name   desc='The name of the author of this spreadsheet.'/>");
      xmlOutput.Append("<output name=id            desc='The assigned ID of the spreadsheet.'/>");
      xmlOutput.Append("<output name=feedlink      desc='The feed link to work for worksheets of the spreadsheet.'/>");
      xmlOutput.Append("<output name=name          desc='The name of this spreadsheet.'/>");
      xmlOutput.Append("<output name=updated       desc='The last updated date and time of this spreadsheet.'/>");
      xmlOutput.Append("<output name=weblink       desc='Link to the spreadsheet.'/>");
      xmlOutput.Append("</mirorel:info>");

      string returnStr = xmlOutput.ToString();
      return returnStr;
    }

  }
}

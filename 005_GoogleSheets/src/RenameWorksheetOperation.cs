/*
 * Renames one worksheet of a Google spreadsheet. Execute first resolves the spreadsheet's
 * worksheets feed URL, then runs ListWorksheetsOperation with the caller's inputs to find the
 * worksheet whose name equals oldName. It takes that worksheet's edit link and its row and column
 * counts, builds worksheet XML carrying newName, and sends an update with an If-Match header.
 * GetDescription returns the help markup that lists the inputs Execute reads and its single
 * success output.
 */
using System;
using System.Data.Common;
using System.Text;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace GoogleSheets
{
    internal class RenameWorksheetOperation : GoogleSheetsBase, IApiMethod
    {
        //sheetrenameworksheet
        public static string OperationName = "sheetrenameworksheet";

        public string GetDescription()
        {
            // Help for the operation
            StringBuilder sb = new StringBuilder();
            sb.Append("<mirorel:info desc='Rename an exisitng Google worksheet.'>");

            sb.Append(GoogleServiceBase.NamespaceDeclarationXml);
            sb.Append(GoogleServiceBase.AuthTokenInputXml);
            sb.Append(GoogleServiceBase.EmailInputXml);

            sb.Append(GoogleServiceBase.PasswordInputXml);

            // The input parameters
            sb.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            sb.Append("<input  name=name     desc='The spreadsheet name. If left blank the feedlink or id is required.' />");
            sb.Append("<input  name=feedlink desc='The feed link of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.' />");
            sb.Append("<input  name=id       desc='The ID of the spreadsheet. This can be obtained from the googleSheetListSpreadsheets operation.'/>");
            sb.Append("<input  name=oldName  desc='The old name of the worksheet.' required=true/>");
            sb.Append("<input  name=newName  desc='The new name for the worksheet.' required=true/>");

            // output
            sb.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            sb.Append("<output name=success    desc='Whether the operation was successful or not.' />");
            sb.Append("</mirorel:info>");
            return sb.ToString();
        }

        public void Execute(IRequestContext context)
        {
            if (ErrorContext.s()) ErrorContext.OU(context, null);
            // Config is assigned before the token lookup and every request below, so the inherited
            // helpers work on this request's context.
            Config = context;

            // Get the access token
            string token = ((GoogleServiceBase)this).GetAuthToken(context, GoogleSheetsBase.ServiceName);

            // feedUrl comes from the first usable source in the order feedlink, id, name; name
            // alone needs the FindContentSource lookup, and giving none of the three throws before
            // any worksheet is listed.
            string feedUrl = "";
            // Get the feed link
            string feedLink = context.GetInput("feedlink");
            // Get the spreadsheet ID
            string spreadsheetId = context.GetInput("id");
            // Get the spreadsheet name
            string name = context.GetInput("name");

            // Work out the operation's feed url
            if (!ErrorContext.fY(feedLink))
            {
                feedUrl = feedLink;
            }
            else if (!ErrorContext.fY(spreadsheetId))
            {
                // Only the text after the last '/' of the id is kept, e.g. an id ending in
                // "/spreadsheets/key1" gives FeedsBaseUrl + "worksheets/key1/private/full"; an id
                // with no '/' is used whole, because LastIndexOf returns -1 and the start becomes
                // 0.
                feedUrl = GoogleSheetsBase.FeedsBaseUrl + @"worksheets/" + StringHelper.SubstringFrom(spreadsheetId, spreadsheetId.LastIndexOf("/") + 1) + @"/private/full";
            }
            else
            {
                if (!ErrorContext.fY(name))
                {
                    feedUrl = FindContentSource(context, token);
                    if (ErrorContext.fY(feedUrl))
                        throw ApiErrorFactory.Create("RenameWorksheetException", "The specified spreadsheet or worksheet cannot be found.");
                }
                else
                {
                    throw ApiErrorFactory.Create("RenameWorksheetException", "The feed link, Id, or name must be specified.");
                }
            }

            // Get spreadsheet information
            Item parameters = context.NewItem();
            // Every caller input is copied so the nested listing sees the same credentials and
            // proxy settings, and the resolved feed URL is added as feedlink on top of them.
            foreach (string key in context.GetInputItem().GetNames())
            {
                parameters.AddEntry(key, context.GetInput(key));
            }
            parameters.AddEntry("feedlink", feedUrl);

            // Find the worksheet
            string editLink = "", rowCount = "", colCount = "";
            string oldName = context.GetInput("oldName");
            // The first listed worksheet whose ggl:sheetname equals oldName wins, using
            // case-sensitive ordinal comparison, and the loop stops there; later sheets with the
            // same name are ignored.
            foreach (Item sheet in context.RunForRows(new ListWorksheetsOperation(), parameters))
            {
                if (sheet.GetEntry("ggl:sheetname").Equals(oldName))
                {
                    editLink = sheet.GetEntry("ggl:editlink");
                    rowCount = sheet.GetEntry("ggl:rowcount");
                    colCount = sheet.GetEntry("ggl:colcount");
                    break;
                }
            }
            // An empty edit link here means no listed sheet matched oldName, so nothing is sent to
            // the server.
            if (ErrorContext.fY(editLink))
            {
                throw ApiErrorFactory.Create("RenameWorksheetException",
                    "Sheet cannot be renamed: No sheet with name {0} can be found.", oldName);
            }

            // Set the old sheet name
            parameters.AddEntry("sheetname", oldName);

            string newName = context.GetInput("newName");
            // The worksheet's current row and column counts are passed along with the new name, so
            // the update XML carries the sheet's existing dimensions.
            string xml = BuildWorksheetXml(newName, rowCount, colCount);

            ObjectMap headers = new ObjectMap();
            // "If-Match: *" lets the update go through whatever the entry's current version is, so
            // no etag from the listing has to be carried over.
            headers.p("If-Match", "*");

            // Send the rename request
            string response = this.SendRequestWithHeadersVersion(GoogleServiceBase.UpdateAction, xml, token, editLink, headers, "3.0");
            // Only a reply that begins with an XML declaration counts as success; any other reply
            // text becomes the exception message.
            if (response.StartsWith("<?xml"))
            {
                RssDataQuery result = new RssDataQuery(context, response);
                context.AddOutput("success", "true");
                context.Log("Worksheet renamed.", null);
            }
            else
            {
                throw new ParameterMissingException(response);
            }
        }
    }
}

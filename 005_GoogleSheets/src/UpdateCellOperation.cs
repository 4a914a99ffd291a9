/*
 * Sets the value of one cell in a Google worksheet. Execute requires a value, resolves the
 * worksheet's cells feed URL (cellsfeed first, then id, then a lookup by sheetname with name or
 * feedlink), and appends the R{row}C{col} cell address. It builds the cell entry XML for that
 * address and sends an update with an If-Match header, reporting success only for an XML reply.
 * GetDescription returns the matching help markup.
 */
using System;
using System.Data.Common;
using System.Text;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace GoogleSheets
{
    internal class UpdateCellOperation : GoogleSheetsBase, IApiMethod
    {
        //sheetupdatecell
        internal static string OperationName = "sheetupdatecell";

        public void Execute(IRequestContext context)
        {
            if (ErrorContext.s()) ErrorContext.OU(context, null);
            Config = context;

            // The edit url
            string editUrl = "";

            // the column name
            string column = context.GetInput("col");

            // the row number
            string row = context.GetInput("row");

            // the new cell value
            string value = context.GetInput("value");

            // The value check runs before the token lookup, and the error names the requested row
            // and column.
            if (ErrorContext.fY(value))
            {
                throw ApiErrorFactory.Create("UpdateCellException", "No value specified for row {0} and column {1}", row, column);
            }

            // access token
            string token = ((GoogleServiceBase)this).GetAuthToken(context, GoogleSheetsBase.ServiceName);

            // Get the worksheet id
            string worksheetId = context.GetInput("id");

            // Get the spreadsheet name
            string name = context.GetInput("name");

            // Get the worksheet name
            string sheetName = context.GetInput("sheetname");

            // Get the cell feed
            string cellsFeed = context.GetInput("cellsfeed");

            // Get the feedlink
            string feedLink = context.GetInput("feedlink");

            // use specified listfeed
            if (!ErrorContext.fY(cellsFeed))
            {
                editUrl = cellsFeed;
            }
            else if (!ErrorContext.fY(worksheetId))
            {
                // e.g. an id ending in "/feeds/worksheets/key1/od6" becomes
                // ".../feeds/cells/key1/od6/private/full".
                editUrl = worksheetId.Replace("/worksheets/", "/cells/") + "/private/full";
            }
            else
            {
                // The lookup needs sheetname together with either name or feedlink; an empty
                // result from it is reported as a missing spreadsheet or worksheet.
                if (!ErrorContext.fY(sheetName) && (!ErrorContext.fY(name) || !ErrorContext.fY(feedLink)))
                {
                    // Otherwise get spreadsheets, worksheets and search the required one from them
                    editUrl = LoadWorksheetInfo(context, token);
                    if (ErrorContext.fY(editUrl))
                        throw ApiErrorFactory.Create("UpdateCellException", "The specified spreadsheet or worksheet cannot be found.");
                }
                else
                {
                    throw ApiErrorFactory.Create("UpdateCellException", "You must specify (a) Id, (b) sheetname and name,  or (c) sheetname and feedlink.");
                }
            }

            // append the row number
            editUrl += "/R" + row + "C" + column;

            // build update entry XML
            string xml = BuildCellEntryXml(editUrl, column, row, value);
            // By now editUrl ends with the cell address, e.g. row "2" and col "3" give
            // ".../private/full/R2C3", and the same URL goes into the entry XML and is used as the
            // request target.
            string response = null;
            // Send the request to update the data
            try
            {
                ObjectMap headers = new ObjectMap();
                // "If-Match: *" applies the update whatever the cell entry's current version is.
                headers.p("If-Match", "*");
                response = this.SendRequestWithHeadersVersion(GoogleServiceBase.UpdateAction, xml, token, editUrl, headers, "3.0");
            }
            catch (ApiException ex)
            {
                if (!ErrorContext.fY(response))
                {
                    throw new ParameterMissingException(response);
                }
                throw new ParameterMissingException(ex);
            }

            // Only a reply that begins with an XML declaration counts as success; any other reply
            // text becomes the exception message.
            if (response.StartsWith("<?xml"))
            {
                context.AddOutput("success", "true");
                context.Log("Cell value at row " + row + ", column " + column + " changed to: " + value, null);
            }
            else
            {
                throw new ParameterMissingException(response);
            }
        }

        public string GetDescription()
        {
            // Help for the operation
            StringBuilder sb = new StringBuilder();
            sb.Append("<mirorel:info desc='Update a particular cell value in a Google worksheet.'>");

            sb.Append(GoogleServiceBase.NamespaceDeclarationXml);
            sb.Append(GoogleServiceBase.AuthTokenInputXml);
            sb.Append(GoogleServiceBase.EmailInputXml);

            sb.Append(GoogleServiceBase.PasswordInputXml);

            // The input parameters
            sb.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            sb.Append("<input name=name       desc='The spreadsheet name.' />");
            sb.Append("<input name=sheetname  desc='The worksheet name.' default='sheet1' />");
            sb.Append("<input name=id         desc='The ID for this worksheet. If you know the ID, enter it to avoid extra trips to the server. This can be obtained from the googleSheetListWorksheets operation. If left empty, the spreadsheet and worksheet names are required.'/>");
            sb.Append("<input name=cellsfeed  desc='The cells feed of the worksheet. This can be obtained from the googleSheetListWorksheets operation. If you know the cellsfeed, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; or id are required.'/>");
            // row and col are inserted into the cell URL as given, without being checked as
            // numbers here.
            sb.Append("<input name=row        desc='The row to edit(i.e. &apos;2&apos; to edit a cell in the second row).' required=true />");
            sb.Append("<input name=col        desc='The column to edit(i.e. &apos;1&apos; to edit a cell in the first column).'. required=true />");
            sb.Append("<input name=value      desc='The value to set in the cell specified by row and column.' required=true />");

            // output
            sb.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            sb.Append("<output name=success   desc='Indicates the success of the operation.' />");

            sb.Append("</mirorel:info>");

            return sb.ToString();
        }
    }
}

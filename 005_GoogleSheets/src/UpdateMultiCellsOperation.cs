/*
 * Updates many cells of a Google worksheet in one batch request. Execute pairs the indexed col,
 * row and value inputs into cell maps, tracking the largest row number, and resolves the cells
 * feed URL the same way as the single-cell update. When that row lies beyond the worksheet's known
 * row count, it first sends a resize of the worksheet, then posts batch XML to the feed's "/batch"
 * URL. Each entry in the reply produces one set of outputs, and an entry titled "error" stops
 * processing with an exception.
 */
using System;
using System.Data.Common;
using System.Text;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace GoogleSheets
{
    internal class UpdateMultiCellsOperation : GoogleSheetsBase, IApiMethod
    {
        //sheetupdatemulticells
        internal static string OperationName = "sheetupdatemulticells";

        public void Execute(IRequestContext context)
        {
            if (ErrorContext.s()) ErrorContext.OU(context, null);
            Config = context;

            int columnCount = context.GetInputCount("col");
            int rowCount = context.GetInputCount("row");
            // Both the col and row inputs must be given at least once before any request is made.
            if (columnCount == 0 || rowCount == 0)
            {
                throw new ParameterMissingException("The 'col' and 'row' must be specified.");
            }
            // col and row must be given the same number of times; value is not counted, and each
            // index reads its own value.
            if (columnCount != rowCount)
            {
                throw new ParameterMissingException("The 'col' count doesn't equal to 'row' count.");
            }

            // Collect all input parameters
            ObjectList cells = new ObjectList();
            int maxRow = 0;
            // Each index i yields one map holding col, row and value, kept in input order for the
            // batch XML.
            for (int i = 0; i < columnCount; i++)
            {
                ObjectMap cell = new ObjectMap();
                cell.p("col", context.GetInput("col", i));
                cell.p("row", context.GetInput("row", i));
                cell.p("value", ErrorContext.YI(context.GetInput("value", i), ""));
                cells.Add(cell);

                // Work out the maximum row number
                if (maxRow < ErrorContext.ToInt(context.GetInput("row", i), 0))
                {
                    maxRow = ErrorContext.ToInt(context.GetInput("row", i), 0);
                }
            }

            // The edit url
            string feedUrl = "";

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
                feedUrl = cellsFeed;
            }
            else if (!ErrorContext.fY(worksheetId))
            {
                feedUrl = worksheetId.Replace("/worksheets/", "/cells/") + "/private/full";
            }
            else
            {
                // The lookup needs sheetname together with either name or feedlink; it is the only
                // branch here that runs a lookup before the update.
                if (!ErrorContext.fY(sheetName) && (!ErrorContext.fY(name) || !ErrorContext.fY(feedLink)))
                {
                    // Otherwise get spreadsheets, worksheets and search the required one from them
                    feedUrl = LoadWorksheetInfo(context, token);
                    if (ErrorContext.fY(feedUrl))
                        throw new ParameterMissingException("Specified spreadsheet or worksheet was not found. Please check the spreadsheet name and worksheet name, then try this again.");
                }
                else
                {
                    throw ApiErrorFactory.Create("UpdateMultiCellsException", "You must specify (a) Id, (b) sheetname and name,  or (c) sheetname and feedlink.");
                }
            }

            // Test if the worksheet needs to be expanded
            if (this.RowCount != null && this.ColumnCount != null && EditUrl != null && maxRow > ErrorContext.ToInt(this.RowCount, 0))
            {
                try
                {
                    string worksheetXml = BuildWorksheetXml(sheetName, ErrorContext.fP(maxRow), this.ColumnCount);
                    ObjectMap headers = new ObjectMap();
                    headers.p("If-Match", "*");
                    string resizeResponse = this.SendRequestWithHeadersVersion(GoogleServiceBase.UpdateAction, worksheetXml, token, EditUrl, headers, "3.0");
                }
                catch (Exception)
                {
                    // Any failure of the resize replaces the original error with this one, and the
                    // batch is not sent.
                    throw new ApiException("SheetUpdateMultiCells", "Unable to resize the worksheet to insert new rows.");
                }
            }

            // build update feed XML
            string batchXml = BuildBatchFeedXml(feedUrl, cells);
            feedUrl += "/batch";

            string response = "";
            // Send the request to update the data
            try
            {
                ObjectMap headers = new ObjectMap();
                headers.p("If-Match", "*");
                // The batch is sent with the insert action and "If-Match: *", so the cell versions
                // on the server are not checked.
                response = SendRequestWithHeaders(GoogleServiceBase.InsertAction, batchXml, token, feedUrl, headers);
            }
            catch (ApiException ex)
            {
                if (!ErrorContext.fY(response))
                {
                    throw new ParameterMissingException(response);
                }
                throw new ParameterMissingException(ex);
            }

            if (response.StartsWith("<?xml"))
            {
                // Return the result
                RssDataQuery result = new RssDataQuery(context, response);

                // Count the number of result entries
                int entry = 0;
                // Only children named "entry" advance the counter, so the 1-based index used in
                // "/feed/entry[n]" counts entries alone and skips the feed's other children.
                for (int i = 0; i < result.GetChildCount(); i++)
                {
                    if (result.GetNodeLocalName(i).ToLower().Equals("entry"))
                    {
                        entry++;

                        // Output the result
                        context.AddOutput("id", result.GetValue("/feed/entry[" + entry + "]/id", null));
                        context.AddOutput("updated", result.GetValue("/feed/entry[" + entry + "]/updated", null));

                        string title = result.GetValue("/feed/entry[" + entry + "]/title", null);
                        context.AddOutput("title", title);
                        context.AddOutput("content", result.GetValue("/feed/entry[" + entry + "]/content", null));
                        context.AddOutput("batchid", result.GetValue("/feed/entry[" + entry + "]/batch:id", null));
                        string reason = result.GetValue("/feed/entry[" + entry + "]/batch:status", "reason");
                        context.AddOutput("batchreason", reason);
                        context.AddOutput("batchtype", result.GetValue("/feed/entry[" + entry + "]/batch:operation", "type"));
                        context.AddOutput("batchinterrupted", result.GetValue("/feed/entry[" + entry + "]/batch:interrupted", "reason"));
                        context.AddOutput("row", result.ResolveValue("/feed/entry[" + entry + "]/gs:cell", "row", null));
                        context.AddOutput("col", result.ResolveValue("/feed/entry[" + entry + "]/gs:cell", "col", null));

                        context.Log("Update " + result.GetValue("/feed/entry[" + entry + "]/batch:id", null), null);

                        // The check comes after this entry's outputs are added, so earlier entries
                        // and the failing one are already output, while later entries are never
                        // read.
                        if (StringHelper.EqualsIgnoreCase(title, "error"))
                        {
                            throw new ApiException("googlesheetsupdate", "Unable to update one of the cells in the row. Error: " + reason);
                        }
                    }
                    result.SetCurrentPath("//");
                }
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
            sb.Append("<mirorel:info desc='Update a multiple cells value in a Google worksheet.'>");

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
            // The "#" marks inputs that repeat; Execute reads them by index and pairs row, col and
            // value at the same position.
            sb.Append("<input name=row#       desc='The row to edit(i.e. &apos;2&apos; to edit a cell in the second row).' required=true />");
            sb.Append("<input name=col#       desc='The column to edit(i.e. &apos;1&apos; to edit a cell in the first column).'. required=true />");
            sb.Append("<input name=value#     desc='The value to set in the cell specified by row and column.' required=true />");

            // output
            sb.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            sb.Append("<output name=id                desc='The id of updated cell.' />");
            sb.Append("<output name=updated           desc='The updated time.' />");
            sb.Append("<output name=title             desc='The title of the operation.' />");
            sb.Append("<output name=content           desc='The content of the operation.' />");
            sb.Append("<output name=batchid           desc='The batch id of the operation.' />");
            sb.Append("<output name=batchreason       desc='The batch reason of the operation.' />");
            sb.Append("<output name=batchtype         desc='The batch type of the operation.' />");
            sb.Append("<output name=batchinterrupted  desc='The batch interrupted message of the operation.' />");
            sb.Append("<output name=row               desc='The row of the updated batch.' />");
            sb.Append("<output name=col               desc='The column of the updated batch.' />");

            sb.Append("</mirorel:info>");

            return sb.ToString();
        }
    }
}

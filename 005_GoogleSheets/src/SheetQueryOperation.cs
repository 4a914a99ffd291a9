/*
 * Queries rows of a Google worksheet by one of two routes chosen in Execute. Without visapilink,
 * QueryListFeed builds a list-feed URL with paging and filter parameters, configures a FeedClient
 * with path mappings, and streams the HTTP response into it through OnDataReceived;
 * ProcessCellEntry reshapes an output item and pushes it. With visapilink, QueryVisualizationApi
 * fetches a JSON-like reply, trims it, quotes its bare keys with QuoteJsonKeys and
 * AppendQuotedKey, and reads columns and rows through GetJsonValue, publishing one result per row.
 * The fields hold state shared between a request and its callbacks, so feedClient and
 * responseBuffer must exist before the request is sent.
 */
using System;
using System.Data.Common;
using System.Security.Cryptography;
using System.Collections.Generic;

namespace GoogleSheets
{
    internal class SheetQueryOperation : GoogleSheetsBase, IApiMethod, IEntryListener, IResponseHandler, ICallbackHandler
    {
        // googleSheetQuery
        private JsonReader jsonReader;
        /// <summary>
        /// responseBuffer, feedClient and pendingError are created or set during QueryListFeed and
        /// used by OnDataReceived while SendRequestWithProgress is running.
        /// </summary>
        private Utf8ByteBuffer responseBuffer = null;
        private FeedClient feedClient = null;
        /// <summary>
        /// Holds an ApiException caught inside OnDataReceived so it surfaces from QueryListFeed
        /// after the request returns instead of being thrown from the callback.
        /// </summary>
        private ApiException pendingError = null;

        public static string OperationName = "sheetquery";

        public void Execute(IRequestContext context)
        {
            if (ErrorContext.s()) ErrorContext.OU(context, null);
            Config = context;

            string query, visApiLink, token;

            // get the query string
            query = context.GetInput("query");

            // get the visualization API link
            visApiLink = context.GetInput("visapilink");

            // access token
            token = ((GoogleServiceBase)this).GetAuthToken(context, GoogleSheetsBase.ServiceName);

            // query without visapilink
            if (ErrorContext.fY(visApiLink))
            {
                QueryListFeed(context, query, token);
            }
            else
            {
                // With visapilink given, a query string is mandatory; the list-feed route is taken
                // only when visapilink is absent, and there the query is optional.
                if (!ErrorContext.fY(query))
                {
                    // Call HTTP request.
                    QueryVisualizationApi(context, visApiLink, query, token);
                }
                else
                {
                    throw ApiErrorFactory.Create("QueryException", "The query string must be specified while visapilink is specified.");
                }
            }
        }

        private void QueryListFeed(IRequestContext context, string query, string token)
        {
            // get the spreadsheet name
            string name = context.GetInput("name");

            // get the sheetname
            string sheetName = context.GetInput("sheetname");

            // IsReverseOrder
            string reverse = context.GetInput("reverse").ToLower();

            // get the sorted column
            string orderBy = context.GetInput("orderby");

            // get the max results
            string maxResults = context.GetInput("maxresults");

            // get the start result
            string start = context.GetInput("start");

            // Get the worksheet id
            string worksheetId = context.GetInput("id");

            // Get the row id
            string rowId = ErrorContext.YI(context.GetInput("rowid"), "");

            // Get the listfeed
            string listFeed = context.GetInput("listfeed");

            // Get the feedlink
            string feedLink = context.GetInput("feedlink");

            // feed link
            string url = "";

            // use specified listfeed or row id
            if (!ErrorContext.fY(listFeed))
            {
                url = listFeed;
            }
            else if (!ErrorContext.fY(rowId))
            {
                // A row id is used as the complete URL, and the paging and filter parameters below
                // are skipped for it.
                url = rowId;
            }
            else if (!ErrorContext.fY(worksheetId))
            {
                // e.g. an id ending in "/feeds/worksheets/key1/od6" becomes
                // ".../feeds/list/key1/od6/private/full".
                url = worksheetId.Replace("/worksheets/", "/list/") + "/private/full";
            }
            else
            {
                if (!ErrorContext.fY(sheetName) && (!ErrorContext.fY(name) || !ErrorContext.fY(feedLink)))
                {
                    // get the list feed url
                    url = base.GetAuthToken(context, token);
                    if (ErrorContext.fY(url))
                        throw ApiErrorFactory.Create("QueryException", "The specified spreadsheet or worksheet cannot be found.");
                }
                else
                {
                    throw ApiErrorFactory.Create("QueryException", "You must specify (a) listfeed, (b) row Id, (c) Id, (d) both the name and sheetname, or (e) sheetname and feedlink.");
                }
            }

            // append the start row and other filter information
            // only if no row id is specified
            if (ErrorContext.fY(rowId))
            {
                // start-index and reverse are always appended, even when empty; reverse was
                // lower-cased on input, so start "1" and reverse "TRUE" give
                // "?start-index=1&reverse=true", and orderby, max-results and sq follow only when
                // given.
                url = url + "?start-index=" + ErrorContext.UrlEncode(start) + "&reverse=" + ErrorContext.UrlEncode(reverse);
                if (!ErrorContext.fY(orderBy))
                {
                    url = url + "&orderby=" + ErrorContext.UrlEncode(orderBy);
                }
                if (!ErrorContext.fY(maxResults))
                {
                    url = url + "&max-results=" + ErrorContext.UrlEncode(maxResults);
                }
                if (!ErrorContext.fY(query))
                {
                    url = url + "&sq=" + ErrorContext.UrlEncode(query);
                }
            }

            // Initialize XReader control
            feedClient = new FeedClient(context);
            feedClient.n(this);
            feedClient.R(true);
            feedClient.d(true);

            // Prepare DataDictionary for the XReader control
            ObjectMap map = new ObjectMap();
            // A list feed answers with a <feed> holding many <entry> elements, while a single row
            // URL answers with one <entry> as the root, so the mapped paths differ by that prefix.
            if (ErrorContext.fY(context.GetInput("rowid")))
            {
                // parent element will be <feed>
                map.p("/feed/entry@etag", "etag");
                map.p("/feed/entry/link@href", "rowlink");
                map.p("/feed/entry/id'", "rowid");
            }
            else
            {
                // parent element will be <entry>
                map.p("/entry@etag", "etag");
                map.p("/entry/link@href", "rowlink");
                map.p("/entry/id'", "rowid");
            }
            // The root path repeats the same rowid test as the map above, so the mapped paths and
            // the root element always agree.
            feedClient.h(map, (ErrorContext.fY(context.GetInput("rowid"))) ? "/feed/entry" : "/entry", true);
            feedClient.K(true);

            // A new buffer per query keeps bytes from an earlier response out of this one.
            responseBuffer = new Utf8ByteBuffer();

            // Send HTTP GET request to the Google server to get the data
            SendRequestWithProgress(GoogleServiceBase.GetAction, null, token, url, "3.0", this);

            // The rethrow comes after the request has finished, so only the last exception stored
            // by OnDataReceived is raised.
            if (pendingError != null)
                throw pendingError;

            feedClient.t();
        }

        public void Consume(ExpressionList<Item> rows) {}

        /// <summary>
        /// The value stored under the empty entry name is moved to ggl:rowid and the empty entry
        /// removed, then each "gsx:"-prefixed name in xml:repeatelementorder is added to
        /// ggl:columnorder without its prefix, e.g. "gsx:amount" adds "amount", keeping the column
        /// order in which the elements appeared.
        /// </summary>
        public void ProcessCellEntry(IRequestContext context)
        {
            Item row = context.GetOutputItem();
            if (!ErrorContext.fY(row.GetEntry("")))
            {
                row.AddEntry("ggl:rowid", row.GetEntry(""));
                row.Remove("");
            }

            // Find out the order of the elements (columns) 
            for (int j = 0; j < row.GetValueCount("xml:repeatelementorder"); j++)
            {
                if (row.GetEntry("xml:repeatelementorder", j).StartsWith("gsx:"))
                {
                    string element = row.GetEntry("xml:repeatelementorder", j);
                    row.AddToList("ggl:columnorder", element.Substring(element.IndexOf(":") + 1));
                }
            }

            // The reshaped item is pushed as one output row.
            context.PushOutput();
        }

        private void QueryVisualizationApi(IRequestContext context, string visApiLink, string query, string token)
        {
            // Construct the request URL
            string url = visApiLink + "&tq=" + ErrorContext.UrlEncode(query);
            // Send HTTP GET request to the Google server to get the data
            string response = SendRequest(GoogleServiceBase.GetAction, null, token, url);
            // An empty reply produces no outputs and no error.
            if (!ErrorContext.fY(response))
            {
                // Remove the unnecessary function part not needed by the JSON format
                response = StringHelper.Substring(response, 39, response.Length - 2);
                // The trimmed reply is passed through QuoteJsonKeys before parsing, since its
                // object keys are not quoted.
                string json = QuoteJsonKeys(response);

                try
                {
                    // Initialize the JSON parsing control.
                    jsonReader = new JsonReader();
                    jsonReader.m(true);
                    jsonReader.F("CacheContent=true");
                    jsonReader.F("ReturnRawString=false");

                    // Load the result data
                    jsonReader.m(json);

                    // Get the result message
                    string status = GetJsonValue("/json/", "status");

                    // Throw error if there is any
                    if (StringHelper.EqualsIgnoreCase(status, "error"))
                    {
                        // Paths here are 1-based, so "[1]" is the first entry of the errors array.
                        string message = GetJsonValue("/json/errors/[1]/", "message");
                        string detailedMessage = GetJsonValue("/json/errors/[1]/", "detailed_message");
                        // This exception is caught by the handler at the end of the try block and
                        // rethrown with the raw reply appended.
                        throw new ParameterMissingException(message + ": " + detailedMessage);
                    }

                    // Get the number of columns
                    jsonReader.J("/json/table/cols/");

                    // A string used to store the order of columns
                    TextBuilder columnIds = new TextBuilder();
                    int columnCount = jsonReader.k();
                    string[] labels = new string[columnCount];
                    for (int j = 0; j < columnCount; j++)
                    {
                        // Spaces are removed from each label, so "Unit Price" becomes "UnitPrice";
                        // the loop index is 0-based while the path index is j+1.
                        labels[j] = GetJsonValue("/json/table/cols/[" + (j + 1) + "]/", "label").Replace(" ", "");
                        columnIds.Append(GetJsonValue("/json/table/cols/[" + (j + 1) + "]/", "id") + ":" + labels[j] + ", ");
                    }
                    // remove the link ','
                    string columnIdText = StringHelper.q(columnIds, 0, columnIds.K() > 0 ? columnIds.K() - 2 : 0);

                    // Collect the values of all rows
                    jsonReader.J("/json/table/rows/");
                    int rowTotal = jsonReader.k();
                    for (int i = 0; i < rowTotal; i++)
                    {
                        // A string used to store the column=value of the row
                        TextBuilder content = new TextBuilder();
                        for (int j = 0; j < labels.Length; j++)
                        {
                            // Get the data of a column
                            string cell = GetJsonValue("/json/table/rows/[" + (i + 1) + "]/c/[" + (j + 1) + "]/", "f");
                            if (ErrorContext.fY(cell))
                            {
                                cell = GetJsonValue("/json/table/rows/[" + (i + 1) + "]/c/[" + (j + 1) + "]/", "v");
                            }

                            // Empty cells are left out of content but still produce their gsx:
                            // output just below.
                            if (!ErrorContext.fY(cell))
                            {
                                content.Append(labels[j] + ":" + cell + ", ");
                            }

                            // Put them in the Content
                            context.AddOutput("gsx:" + labels[j], cell);
                        }
                        // remove the link ','
                        string contentText = StringHelper.q(content, 0, content.K() > 0 ? content.K() - 2 : 0);

                        // columnids is the same string on every row; each row's outputs are
                        // published as a separate result numbered from 1.
                        context.AddOutput("columnids", columnIdText);
                        context.AddOutput("content", contentText);
                        Publish("Google worksheet query result " + (i + 1), null);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while parsing or reading, including the error status above, is
                    // rethrown with the trimmed reply appended to help diagnose it.
                    throw new ParameterMissingException(ex.Message + "\r\n" + response);
                }
            }
        }

        /// <summary>
        /// Get the JSON value
        /// </summary>
        private string GetJsonValue(string path, string name)
        {
            // Any exception from the reader is swallowed and "" returned, so callers test the
            // value instead of handling errors.
            string value = "";
            try
            {
                jsonReader.J(path + name);
                value = jsonReader.E();
            }
            catch (Exception) { }
            return value;
        }

        /// <summary>
        /// Parse the string that contains ':' but not between ""
        /// So we can add quote before ':'
        /// There are some ',' in the string - so split level by [] or {}
        /// using Split function with ',' will cause error
        /// </summary>
        private string QuoteJsonKeys(string text)
        {
            TextBuilder builder = new TextBuilder();
            // Single quotes become double quotes and an array that opens with a comma gets an
            // empty string as its first element; the result is split on ',' by ErrorContext.KY.
            string[] parts = ErrorContext.KY(text.Replace("'", "\"").Replace("[,", "[\"\","), ",");
            // The pieces are rejoined with ',' in their original order, each passed through
            // AppendQuotedKey; the first piece gets no leading comma.
            AppendQuotedKey(builder, parts[0]);
            for (int i = 1; i < parts.Length; i++)
            {
                builder.Append(",");
                AppendQuotedKey(builder, parts[i]);
            }
            return builder.ToString();
        }

        private void AppendQuotedKey(TextBuilder builder, string part)
        {
            // An empty piece adds nothing, but the comma QuoteJsonKeys wrote before it stays.
            if (ErrorContext.fY(part))
            {
                return;
            }

            // Use ':' to separate the key and value
            int colon = part.IndexOf(":");
            int quote = part.IndexOf("\"");

            // A key is quoted only when a colon exists past position 0 and no double quote comes
            // before it, so already quoted strings that contain ':' pass through unchanged.
            if (colon > 0 && (quote < 0 || quote > colon))
            {
                for (int i = 0; i < colon; i++)
                {
                    if (!IsBracket(part[i]))
                    {
                        // Quote the key that follows the opening brackets
                        builder.Append(StringHelper.Substring(part, 0, i)).Append("\"").Append(StringHelper.Substring(part, i, colon)).Append("\"").Append(":");
                        AppendQuotedKey(builder, StringHelper.SubstringFrom(part, colon + 1));
                        break;
                    }
                }
            }
            else
            {
                // Pieces without a key before a colon, such as plain values or quoted strings, are
                // copied as they are.
                builder.Append(part);
            }
        }

        private bool IsBracket(char c)
        {
            switch (c)
            {
                case '{':
                case '}':
                case '[':
                case ']':
                    return true;

                default:
                    return false;
            }
        }

        // Callback interface members that this operation does not use.
        public void OnIntText(int code, string text) { }
        public void OnMessage(string name, int code, string text) { }
        public void OnIndexedText(int index, string text) { }
        public void OnCode(int code) { }
        public void AddError(int code, string message) { }
        public void OnDetail(string name, string value) { }
        public void OnNamedFlags(string name, bool[] flags) { }
        public void ValidateCertificate(byte[] certificate, string subject, string issuer, string status, bool[] accept) { }
        public void AddStatus(string status) { }
        public void OnFullRecord(string field1, string field2, string field3, string field4, string field5, bool flag) { }
        public void OnFinish(int code) { }
        public void OnNamedCount(string name, int count, string text) { }
        public void OnIndexedPair(int index, string name, string value) { }


        /// <summary>
        /// Only data of kind 1 is buffered and passed on; other kinds are ignored.
        /// </summary>
        public void OnDataReceived(int kind, long offset, int length, byte[] data)
        {
            if (kind == 1)
            {
                try
                {
                    // Hand the binary data to the XML reading control.
                    responseBuffer.AppendBytes(data);
                    // Each chunk is added to responseBuffer before anything reaches feedClient, so
                    // the buffer, not the single chunk, decides what text is passed on.
                    feedClient.B(responseBuffer.TrimIncompleteCharacter());
                }
                catch (ApiException ex)
                {
                    // The exception is stored rather than thrown out of the callback;
                    // QueryListFeed raises it after the request returns.
                    pendingError = ex;
                }
            }
        }

        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info desc='Query rows in a Google worksheet.'>");
            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append(GoogleSheetsBase.GsxNamespaceDeclaration);
            builder.Append(GoogleServiceBase.AuthTokenInputXml);
            builder.Append(GoogleServiceBase.EmailInputXml);
            builder.Append(GoogleServiceBase.PasswordInputXml);
            builder.Append(GoogleServiceBase.MaxResultsInputXml);
            builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            builder.Append("<input name=listfeed" +
                "      desc='The listfeed of the worksheet that you are updating. This can be obtained from the googleSheetListWorksheets operation. If you know the listfeed, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; or id are required.'/>");
            builder.Append("<input  name=name" +
                "         desc='The spreadsheet name.' />");
            builder.Append("<input  name=sheetname" +
            "    desc='The worksheet name.'  default='sheet1' />");
            builder.Append("<input  name=id" +
                "           desc='The ID of the worksheet that you are searching. This can be obtained from the googleSheetListWorksheets operation. If you know the feed link, enter it to avoid the extra trips to the server. If left empty, both the spreadsheet and worksheet names or visapilink are required.'/>");
            builder.Append("<input  name=rowid" +
            "        desc='The ID of the row in the worksheet that you are searching.'/>");
            builder.Append("<input  name=visapilink" +
            "   desc='The Google visualization API link for the worksheet. This can be obtained from the googleSheetListWorksheets operation. If visapilink is specified, you can query sheets by similar SQL language and the query string must be specified.'/>");
            builder.Append("<input  name=query" +
                "        desc='The query string that specifies the columns to query, the binary operators and the values. Supported binary operators include; &apos;=&apos;, &apos;&lt;&gt;&apos;, &apos;&lt;&apos;, &apos;&gt;&apos;, &apos;and&apos; and &apos;or&apos;. Leave it empty to get all rows. If visapilink is specified. This must be specified and you can query sheets by similar SQL language. e.g. \"select *\", \"select A, B where A = 100\". You can get columns by specifying column id, e.g. \"A\", \"B\", \"C\", \"D\"... or \"*\". More language detail you can obtain from \"http://code.google.com/apis/chart/interactive/docs/querylanguage.html\".' />");
            builder.Append("<input  name=start" +
                "        desc='The index of the first result to return.' default='1' />");
            builder.Append("<input  name=reverse" +
            "      desc='Enter &apos;TRUE&apos; if you want results sorted in descending order by row number. Otherwise, they will be returned in ascending order.' default='FALSE' values='FALSE,TRUE' />");
            builder.Append("<input  name=orderby" +
                "      desc='Enter column name if you want results ordered by that column. By default, results are returned in the same order as they appear in the worksheet.' />");
            builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            builder.Append("<output name=content" +
                "      desc='The contents of the row (expect the first column).'/>");
            builder.Append("<output name=rowlink" +
                "      desc='The link for the particular row. This can be used for updating/deleting the row.'/>");
            builder.Append("<output name=title" +
                "        desc='The contents of the first column of the row.'/>");
            builder.Append("<output name=updated" +
                "      desc='Date and time the row was last updated.'/>");
            builder.Append("<output name=columnids" +
            "    desc='Each column id and column label [id:label]. This only be output when the visapilink is specified.'/>");
            builder.Append("<output name=columnOrder#" +
            " desc='List of columns in order that the appear in the spreadsheet.' />");
            builder.Append("<output name=gsx:*" +
            "        desc='Other output determined by the column headers in the worksheet.'/>");
            builder.Append("</mirorel:info>");
            return builder.ToString();
        }
    }
}

/*
 * Updates one row of a Google Sheets worksheet. Execute finds the row's edit link, either from the
 * rowlink input or through GetRowEditLink using row plus id or name and sheetname. It fetches the
 * current entry by passing '3.0' to SendRequestWithVersion and builds a values map from the map:*
 * inputs. When the fetched document is an entry, columns not named in the inputs are filled from
 * it through GetNodeType; otherwise only the mapped columns are sent. The body from
 * BuildRowEntryXml goes out as an update with an If-Match header, and the edit link in the XML
 * reply becomes the rowlink output.
 */
using System;
using System.Collections;
using GoogleSheets;

namespace GoogleSheets
{
	internal class UpdateRowOperation : GoogleSheetsBase, IApiMethod
    {
        public static string OperationName = "sheetupdaterow";
        
        public void Execute(IRequestContext context)
        {
            bool flag;
            string authToken;
            string row;
            string rowLink;
            string name;
            string sheetName;
            string id;
            string editLink;
            ApiException error;
            RssDataQuery query;
            string response;
            string requestBody;
            ObjectMap values;
            string[] mapKeys;
            int index;
            string column;
            string value;
            int nodeIndex;
            string nodeName;
            string fieldName;
            ObjectMap headers;

            // When ErrorContext.s() returns true, the context is handed to ErrorContext.OU before
            // anything else runs.
            flag = !ErrorContext.s();
            if (!flag)
            {
                ErrorContext.OU(context, null);
            }

            this.agt = context;

            // GetAuthToken runs before any input is validated, so it is called even on runs that
            // then throw ParameterMissingException.
            authToken = ((GoogleServiceBase)this).GetAuthToken(context, GoogleSheetsBase.ServiceName);
            row = context.GetInput("row");
            rowLink = context.GetInput("rowlink");
            
            name = context.GetInput("name");
            sheetName = context.GetInput("sheetname");
            id = context.GetInput("id");
            
            editLink = "";
            
            // A rowlink input takes precedence over every other locator and skips the
            // GetRowEditLink lookup entirely.
            flag = ErrorContext.fY(rowLink);
            if (!flag)
            {
                editLink = rowLink;
            }
            else
            {
                // The lookup path needs row plus either id or both name and sheetname. For
                // example, row '3' with id passes, row '3' with only name fails, and any run
                // without row fails.
                flag = ErrorContext.fY(row) || (ErrorContext.fY(id) && (ErrorContext.fY(name) || ErrorContext.fY(sheetName)));
                if (!flag)
                {
                    // A link for which fY returns true is reported as the spreadsheet, worksheet
                    // or row not being found.
                    editLink = this.GetRowEditLink(context, authToken);
                    flag = !ErrorContext.fY(editLink);
                    if (!flag)
                    {
                        throw new ParameterMissingException("Specified spreadsheet, worksheet or row was not found.");
                    }
                }
                else
                {
                    throw new ParameterMissingException("You must specify either rowlink or specify row and either both name, sheetname or id.");
                }
            }
            
            response = null;
            
            try
            {
                // The current entry is fetched first so that columns not being updated can be
                // carried into the update body.
                response = this.SendRequestWithVersion(GoogleServiceBase.GetAction, null, authToken, editLink, "3.0");
            }
            catch (ApiException ex)
            {
                error = ex;
                
                flag = ErrorContext.fY(response);
                if (!flag)
                {
                    throw new ParameterMissingException(response);
                }
                else
                {
                    throw new ParameterMissingException(error);
                }
            }
            
            // Load the current row entry.
            query = new RssDataQuery(context, response);
            requestBody = null;
            
            // The current node name is lowercased and compared with 'entry'. If it is anything
            // else, the body is built from the map:* inputs alone.
            flag = query.GetCurrentContent().ToLower().Equals("entry");
            if (!flag)
            {
                values = new ObjectMap();
                
                // Each map:* input holds a column name as its value. The new value sits in the
                // input named after the key minus its 4-character 'map:' prefix. For example,
                // 'map:price'='Price' and 'price'='9' put price→'9' into values.
                mapKeys = context.GetInputItem().GetNamesLike("map:*");
                
                for (index = 0; index < mapKeys.Length; index++)
                {
                    column = context.GetInput(mapKeys[index]).ToLower();
		            value = context.GetInput(mapKeys[index].Substring(4));
                
		            values.p((object)column, (object)value);
                }
                
                requestBody = this.BuildRowEntryXml(values);
            }
            else
            {
                values = new ObjectMap();
                
                mapKeys = context.GetInputItem().GetNamesLike("map:*");
                
                // Switch to entry
                query.SetCurrentPath("/entry");
                
                for (index = 0; index < mapKeys.Length; index++)
                {
                    column = context.GetInput(mapKeys[index]).ToLower();
                    
                    // Change to id
                    flag = column.Equals("_id");
                    // A mapped column of '_id' is matched as 'id' against the entry's field names.
                    if (flag)
                    {
                        column = "id";
                    }
                    
                    value = context.GetInput(mapKeys[index].Substring(4));
                    
                    // For every mapped column, each child node of /entry is scanned. nodeIndex
                    // runs from 1 to GetChildCount() and is shifted down by one for the 0-based
                    // lookups. Node names without ':' are skipped.
                    for (nodeIndex = 1; nodeIndex <= query.GetChildCount(); nodeIndex++)
                    {
                        nodeName = query.GetNodeSerial(nodeIndex - 1);
                        
                        flag = nodeName.IndexOf(":") != -1;
                        if (!flag)
                        {
                            continue;
                        }
                        
                        fieldName = query.StripPrefix(nodeName);
                        
                        // A matching field always takes the input value, even over one stored on
                        // an earlier pass. A field that does not match is filled from the entry
                        // only if it is not yet in values, so an input value set earlier is never
                        // overwritten. For example, with inputs for price and then qty, the qty
                        // pass keeps price's new value because ContainsKey already returns true.
                        flag = fieldName.Equals(column);
                        if (flag)
                        {
                            values.p((object)fieldName, (object)value);
                        }
                        else
                        {
                            flag = values.ContainsKey((object)fieldName);
                            if (!flag)
                            {
                                values.p((object)fieldName, (object)query.GetNodeType(nodeIndex - 1));
                            }
                        }
                        
                    }
                }
                
                requestBody = this.BuildRowEntryXml(values);
            }
            
            response = "";
            
            try
            {
                headers = new ObjectMap();
                
                // Without an etag input the header is If-Match: *, which under HTTP rules matches
                // any stored version. With an etag, the server applies the update only if the row
                // still carries that ETag.
                flag = !ErrorContext.fY(context.GetInput("etag"));
                if (!flag)
                {
                    headers.p((object)"If-Match", (object)"*");
                }
                else
                {
                    headers.p((object)"If-Match", (object) context.GetInput("etag"));
                }
                
                // The update is sent to the same edit link the entry was fetched from.
                response = this.SendRequestWithHeaders(GoogleServiceBase.UpdateAction, requestBody, authToken, editLink, headers);
            }
            catch (ApiException ex)
            {
                error = ex;
                
                flag = ErrorContext.fY(response);
                if (!flag)
                {
                    throw new ParameterMissingException(response);
                }
                else
                {
                    throw new ParameterMissingException(error);
                }
            }
            
            // Success is judged only by the reply starting with '<?xml'. Any other reply text is
            // thrown as the error message.
            flag = response.StartsWith("<?xml");
            if (flag)
            {
                // Update the row link output.
                query = new RssDataQuery(context, response);
                
                // rowlink is the href of the link with rel='edit' in the returned entry. Callers
                // can pass it back as rowlink to skip the lookup on the next update.
                context.AddOutput("rowlink", query.GetValue("/entry/link[@rel='edit']", "href"));
                
                // Set the success output.
                context.AddOutput("success", "true");
                
                context.Log("Row updated.", (Hashtable)null);
            }
            else
            {
               throw new ParameterMissingException(response);
            }
        }        
        /// <summary>
        /// Declares the shared auth inputs, the row locators, etag and the required map:* column
        /// inputs, followed by the rowlink and success outputs. sheetname is declared with default
        /// 'sheet1'.
        /// </summary>
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();

            builder.Append("<mirorel:info desc='Update an exisitng row in a Google worksheet. Note that this only works with worksheets containing column headers.'>");
            
            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append(GoogleServiceBase.AuthTokenInputXml);
            builder.Append(GoogleServiceBase.EmailInputXml);
            builder.Append(GoogleServiceBase.PasswordInputXml);
            builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            builder.Append("<input name=rowlink     desc='The link for the row to be updated. If you know the rowlink, enter it to avoid extra requests to the server. This can be obtained by a call to googleSheetsQuery. If left empty, the spreadsheet, worksheet and row are required.'/>");
            builder.Append("<input name=name        desc='The spreadsheet name.' />");
            builder.Append("<input name=sheetname   desc='The worksheet name.' default='sheet1' />");
            builder.Append("<input name=id          desc='The ID of the worksheet that you are updating. This can be obtained from the googleSheetListWorksheets operation. Not needed if specifying &apos;id&apos; or &apos;rowlink&apos;. Otherwise, if you know the ID, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; are required.'/>");
            builder.Append("<input name=row         desc='The row # of data to be updated. The column headers cannot be deleted so the first row of data is row 1.'/>");
            builder.Append("<input name=etag        desc='The ETag value for the row to be deleted. If provided, this will ensure that the row has not been subsequently updated. This can be obtained from the googleSheetQuery operation.' />");
            builder.Append("<input name=map:*       desc='The column values to be updated.' required='true' />");

            builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            
            builder.Append("<output name=rowlink    desc='The link for the updated row. This can be used for updating/deleting the row.'/>");
            builder.Append("<output name=success    desc='Indicates the success of the operation.' />");

            builder.Append("</mirorel:info>");
            
            string getDescriptionXMLRetVal = builder.ToString();
             
            return getDescriptionXMLRetVal;
        }
        
    }
}

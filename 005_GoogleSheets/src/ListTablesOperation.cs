/*
 * Lists the sheets of the chosen Google Sheets spreadsheets as table rows, each with its IDs,
 * size, locale and any user-defined range. SendRequest turns the Spreadsheet, SpreadsheetId,
 * FolderId and FolderName connection properties into lists of IDs and names. ListSpreadsheets then
 * either returns explicit IDs or runs paged listing requests whose rows come back through
 * ProcessRow. For each spreadsheet, a request to the Sheets v4 endpoint yields one row per sheet,
 * and a failed request may be retried with growing waits through RequestWithRetry. EmitTables
 * merges these sheets with DefineTables entries, and EmitTable pushes the output rows with unique
 * names. Every request shares InputItem, whose query, url and paging entries are overwritten step
 * by step, so the order of these calls matters.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;
using System.Text.RegularExpressions;

namespace GoogleSheets {
	internal class ListTablesOperation : SchemaReadOperation, IApiMethod, IDescribed {
		/// <summary>
		/// ProcessRow sets this from each listed row, and the paging loop in ListSpreadsheets keeps
		/// requesting while it is non-null.
		/// </summary>
		private string nextPageToken;
		/// <summary>
		/// Stays unset when SpreadsheetId is used; ListSpreadsheets and the APIKey checks consult
		/// it to tell whether spreadsheets were named explicitly.
		/// </summary>
		private string spreadsheetSetting;

		public override void LoadSchemas() {
		}

		public override void SendRequest() {
			// use property if available
			if (!ErrorContext.fY(u.GetConnectionProperty("SpreadsheetId")))
			{
				spreadsheetIds = ErrorContext.aH(ErrorContext.KY(u.GetConnectionProperty("SpreadsheetId"), ","));
			}
			else
			{
				spreadsheetSetting = u.GetConnectionProperty("Spreadsheet");
				if (!ErrorContext.fY(spreadsheetSetting))
				{
					// AddSpreadsheets sorts each value into spreadsheetIds or spreadsheetNames,
					// and a single name clears idsOnly.
					AddSpreadsheets(ErrorContext.KY(spreadsheetSetting, ","));
				}
			}
			// Folder properties are read only when no spreadsheet ID came from the properties
			// above, so IDs take precedence; a Spreadsheet setting made only of names still lets
			// the folder filters apply.
			if (spreadsheetIds.GetCount() <= 0)
			{
				string folderIdSetting = u.GetConnectionProperty("FolderId");
				string folderNameSetting = u.GetConnectionProperty("FolderName");
				if (!ErrorContext.fY(folderIdSetting))
				{
					folderIds = ErrorContext.aH(ErrorContext.KY(folderIdSetting, ","));
					filterByFolder = true;
				}
				if (!ErrorContext.fY(folderNameSetting))
				{
					folderNames = ErrorContext.aH(ErrorContext.KY(folderNameSetting, ","));
					filterByFolder = true;
				}
			}
			bool useSimpleNames = ErrorContext.ToBool(u.GetConnectionProperty("UseSimpleNames"), false);
			KeyIndexMap<string, TableDefinition> definedTables = ParseDefinedTables();
			// A token left from an earlier run would make the first listing request start mid-way
			// through the results.
			InputItem.Remove("NextPageToken");
			InputItem.AddEntry("requesttype", "GET");
			// Example: with ShowTrashedFiles unset and no folder names, the query is
			// "trashed=false and mimeType='application/vnd.google-apps.spreadsheet'". With folder
			// names it selects folders instead, so that ResolveFolderIds can look them up by name.
			string query = ErrorContext.ToBool(InputItem.GetEntry("ShowTrashedFiles"), false) ? "" : "trashed=false and ";
			if (folderNames.GetCount() > 0)
			{
				query += "mimeType='application/vnd.google-apps.folder'";
			}
			else
			{
				query += "mimeType='application/vnd.google-apps.spreadsheet'";
			}
			InputItem.AddEntry("query", query);
			// With an APIKey, only explicit IDs are accepted: the first throw requires Spreadsheet
			// or SpreadsheetId to pass the check, and the second requires every Spreadsheet value
			// to have looked like an ID (idsOnly still true).
			if (!ErrorContext.fY(InputItem.GetEntry("APIKey")))
			{
				if (ErrorContext.fY(spreadsheetSetting) && ErrorContext.fY(u.GetConnectionProperty("SpreadsheetId")))
				{
					throw ErrorMessages.CreateException("500", "You must specify at least one Spreadsheet Id while using the APIKey authentication.");
				}
				if (!this.idsOnly)
				{
					throw ErrorMessages.CreateException("500", "You can only specify Ids in Spreadsheet connection property while using the APIKey authentication.");
				}
			}
			// This is null when folder filtering found no folder IDs; then no sheets are read, and
			// only DefineTables entries are emitted, as placeholders.
			ObjectList sources = ListSpreadsheets();
			GrowableList<SheetInfo> sheets = new GrowableList<SheetInfo>();
			if (sources != null)
			{
				foreach (object source in sources)
				{
					string spreadsheetId;
					// Listing rows arrive as Items carrying an "id" entry, while IDs taken from
					// the properties arrive as plain strings from ToObjectList.
					if (source is Item)
					{
						spreadsheetId = ((Item)source).GetEntry("id");
					}
					else spreadsheetId = ErrorContext.PJ(source);
					// The key is appended to the URL only when an APIKey is set; otherwise the
					// request relies on the OAuth token carried by InputItem.
					string url = (ErrorContext.fY(InputItem.GetEntry("APIKey"))) ? "https://sheets.googleapis.com/v4/spreadsheets/" + spreadsheetId + "?includeGridData=false" :
						"https://sheets.googleapis.com/v4/spreadsheets/" + spreadsheetId + "?includeGridData=false&key=" + InputItem.GetEntry("APIKey");
					// Each element under sheets/properties becomes one row, and the
					// spreadsheet-level locale, ID and title are copied onto every row under the
					// __culture, __spreadsheetid and __title names read below.
					InputItem.AddEntry("repeatElementXpath", "/json/sheets/properties");
					InputItem.AddEntry("elementpath#", "json/properties/locale");
					InputItem.AddEntry("elementname#", "__culture");
					InputItem.AddEntry("elementpath#", "json/spreadsheetId");
					InputItem.AddEntry("elementname#", "__spreadsheetid");
					InputItem.AddEntry("elementpath#", "json/properties/title");
					InputItem.AddEntry("elementname#", "__title");
					InputItem.AddEntry("url", url);
					try
					{
						// The result is kept in the sheetRows field and is replaced for each
						// spreadsheet.
						sheetRows = Context.RunForRows(new ResultStep(), InputItem);
					}
					catch (Exception exception)
					{
						// Only NotFoundError is retried, with the wait and retry count reset from
						// RetryWaitTime (default 2000 ms) and MaximumRequestRetries (default 4)
						// before each spreadsheet's retries. Any other failure is rethrown with
						// the spreadsheet ID appended.
						if (exception is NotFoundError)
						{
							retryWaitTime = ErrorContext.ToInt(u.GetConnectionProperty("RetryWaitTime"), 2000);
							remainingRetries = ErrorContext.ToInt(u.GetConnectionProperty("MaximumRequestRetries"), 4);
							sheetRows = RequestWithRetry(InputItem, Context);
						}
						else
						{
							throw new ApiException("500", ErrorContext.ar(exception) + " SpreadsheetId:" + spreadsheetId);
						}
					}
					if (sheetRows != null)
					{
					    foreach (Item row in sheetRows)
					    {
					        // One SheetInfo is built per sheet, and the row and column counts stay
					        // as the strings the response gave.
					        SheetInfo sheet = new SheetInfo();
					        sheet.SpreadsheetId = row.GetEntry("__spreadsheetid");
					        sheet.SheetId = row.GetEntry("sheetId");
					        sheet.SpreadsheetTitle = row.GetEntry("__title");
					        sheet.Culture = row.GetEntry("__culture");
					        sheet.SheetTitle = row.GetEntry("title");
					        sheet.ColumnCount = row.GetEntry("gridProperties.columncount");
					        sheet.RowCount = row.GetEntry("gridProperties.rowcount");
					        sheets.Add(sheet);
					    }
					}
				}
			}
			EmitTables(useSimpleNames, sheets, definedTables);
		}

		/// <summary>
		/// Sleeps before every attempt, so even the first retry waits. Example with the defaults
		/// 2000 and 4: attempts follow waits of 2000, 4000, 8000 and 16000 ms; when the fourth
		/// fails, remainingRetries is 0 and an ApiException is thrown after about 30 s of waiting.
		/// Only ApiException is caught, so other exceptions pass through unchanged.
		/// </summary>
		public Item[] RequestWithRetry(Item request, IRequestContext context)
		{
			System.Threading.Thread.Sleep(retryWaitTime);
			remainingRetries -= 1;
			try
			{
				return context.RunForRows(new ResultStep(), request);
			}
			catch (ApiException ex)
			{
				if (ex is NotFoundError)
				{
					if (remainingRetries > 0)
					{
						retryWaitTime *= 2;
						return RequestWithRetry(request, context);
					}
					// When the folderid, foldername and spreadsheet properties all fail the check,
					// the error instead suggests narrowing the listing with those properties.
					if (ErrorContext.fY(u.GetConnectionProperty("folderid")) && ErrorContext.fY(u.GetConnectionProperty("foldername")) && ErrorContext.fY(u.GetConnectionProperty("spreadsheet")))
					{
						{
							throw new ApiException("500", "Use Spreadsheet/Folder connection property to avoid 429 and list subset of sheets");
						}
					}
					throw new ApiException("500", ErrorContext.ar(ex));
				}
				throw new ApiException("500", ErrorContext.ar(ex));
			}
		}

		/// <summary>
		/// Returns the spreadsheets to read: explicit IDs (plus IDs resolved from names) as
		/// strings, listing rows as Items, or null when folder filtering yields no folder IDs.
		/// </summary>
		private ObjectList ListSpreadsheets()
		{
			if (!ErrorContext.fY(spreadsheetSetting) || !ErrorContext.fY(u.GetConnectionProperty("SpreadsheetId")))
			{
				// idsOnly is false only when AddSpreadsheets saw a name, so a lookup request is
				// made just in that case.
				if (!idsOnly)
				{
					var resolvedIds = ResolveSpreadsheetIds(spreadsheetNames);
					spreadsheetIds.AddRange(resolvedIds);
				}
				return ToObjectList(spreadsheetIds);
			}
			if (filterByFolder)
			{
                if (folderNames.GetCount() > 0)
                {
                    // Folder names resolve to IDs through a single listing request, and IDs
                    // already given in FolderId are not added again.
                    var resolvedFolders = ResolveFolderIds(folderNames);
                    folderIds.AddRange(resolvedFolders);
                }
                if (folderIds.GetCount() > 0)
                {
                    // This replaces the query built in SendRequest. Example: folder IDs A and B
                    // give "mimeType='application/vnd.google-apps.spreadsheet' AND (('A' in
                    // parents) OR ('B' in parents))".
                    InputItem.AddEntry("query", "mimeType='application/vnd.google-apps.spreadsheet'");
                    string query = InputItem.GetEntry("query");
                    query += " AND (";
                    for (int i = 0; i < folderIds.GetCount(); i++)
                    {
                        if (i != folderIds.GetCount() - 1)
                        {
                            query += "('" + folderIds.ItemAt(i) + "' in parents) OR ";
                        }
                        else
                        {
                            query += "('" + folderIds.ItemAt(i) + "' in parents))";
                        }
                    }
                    InputItem.AddEntry("query", query);
                }
                else
                {
                    return null;
                }
            }

			try
			{
				// Each page's rows reach ProcessRow, and the token from the last row processed
				// decides whether another page is fetched with NextPageToken set.
				Context.RunWithListener(new ListResourcesOperation(), InputItem, this);
				while (nextPageToken != null)
				{
					InputItem.AddEntry("NextPageToken", nextPageToken);
					Context.RunWithListener(new ListResourcesOperation(), InputItem, this);
				}
			}
			catch (ApiException ex)
			{
				throw ex;
			}

			return foundSpreadsheets;
		}

		private ExpressionList<string> ResolveFolderIds(ExpressionList<string> names)
		{
			// Name lookups build on the query already in InputItem and remove it afterwards, so later
			// requests do not inherit the name filter.
			InputItem.AddEntry("query", BuildNameQuery(names, InputItem));
			InputItem.AddEntry("skipChildren", "true");
			Item[] folders = Context.RunForRows(new ListResourcesOperation(), InputItem, null);
            InputItem.Remove("query");
			ExpressionList<string> ids = new ExpressionList<string>();
			if (folders.Length > 0)
			{
				foreach (Item folder in folders)
				{
					// Only IDs not already in folderIds are returned, because the caller appends
					// the result to that list.
					if (!folderIds.Contains(folder.GetEntry("id")))
						ids.Add(folder.GetEntry("id"));
				}
			}
			return ids;
		}

		/// <summary>
		/// Works like ResolveFolderIds but for spreadsheet names, building on the query already set
		/// in InputItem; IDs already in spreadsheetIds are dropped because the caller appends the
		/// result.
		/// </summary>
		private ExpressionList<string> ResolveSpreadsheetIds(ExpressionList<string> names)
		{
			InputItem.AddEntry("query", BuildNameQuery(names, InputItem));
			Item[] files = Context.RunForRows(new ListResourcesOperation(), InputItem, null);
            InputItem.Remove("query");
			ExpressionList<string> ids = new ExpressionList<string>();
			if (files.Length > 0)
			{
				foreach (Item file in files)
				{
					if (!spreadsheetIds.Contains(file.GetEntry("id")))
						ids.Add(file.GetEntry("id"));
				}
			}
			return ids;
		}

		/// <summary>
		/// Appends a group of OR-ed name matches to the request's current query. Example: query "q"
		/// and the names Budget and Bob's give "q AND (name='Budget' OR name='Bob\'s')".
		/// </summary>
		public static string BuildNameQuery(ExpressionList<string> names, Item request)
		{
			string query = request.GetEntry("query");
			if (!ErrorContext.fY(query))
			{
				query += " AND (";
			}
			for (int i = 0; i < names.GetCount(); i++)
			{
				string name = names.ItemAt(i);
				if (name != null)
				{
					// Backslashes are doubled before quotes are escaped, so the backslash added in
					// front of a quote is not doubled again.
					name = name.Replace("\\", "\\\\").Replace("'", "\\'");
				}
				if (i != names.GetCount() - 1)
				{
					query += "name='" + name + "' OR ";
				}
				else
				{
					query += "name='" + name + "')";
				}
			}
			return query;
		}

		/// <summary>
		/// A value counts as an ID when it contains a whole word of exactly 33 or 44 letters,
		/// digits, hyphens or underscores; Regex.Match searches anywhere in the value. Any other
		/// value is a name, which clears idsOnly and later needs a lookup request.
		/// </summary>
		private void AddSpreadsheets(string[] values)
		{
			foreach (string value in values)
			{
				if (!Regex.Match(value, "\\b([a-zA-Z0-9-_]{33})\\b|\\b([a-zA-Z0-9-_]{44})\\b").Success)
				{
					if (this.idsOnly)
					{
						this.idsOnly = false;
					}
					spreadsheetNames.Add(value);
				}
				else
					spreadsheetIds.Add(value);
			}
		}

		/// <summary>
		/// Defined tables are emitted first. Each is matched against the first sheet whose
		/// "SpreadsheetTitle_SheetTitle" or "SpreadsheetId_SheetTitle" equals its target under
		/// EqualsIC, and a definition with no match is emitted as a SheetInfo holding only its
		/// table name. After that, the remaining sheets are emitted under their default names.
		/// </summary>
		protected internal void EmitTables(bool useSimpleNames, GrowableList<SheetInfo> sheets, KeyIndexMap<string, TableDefinition> definedTables)
		{
			KeyIndexMap<string, SheetInfo> definedSheets = new KeyIndexMap<string, SheetInfo>();
			if (definedTables.B() > 0)
			{
				KeyEnumerator keys = definedTables.n();
                while (keys.HasMoreElements())
                {
                    bool found = false;
                    string tableName = (string)keys.NextElement();
                    TableDefinition definition = definedTables.m(tableName);
                    foreach (SheetInfo sheet in sheets)
                    {
                        if (ErrorContext.EqualsIC(definition.TargetName, sheet.SpreadsheetTitle + "_" + sheet.SheetTitle) || ErrorContext.EqualsIC(definition.TargetName, sheet.SpreadsheetId + "_" + sheet.SheetTitle))
                        {
                            found = true;
                            sheet.TableName = tableName;
                            sheet.IsUserDefined = true;
                            sheet.Range = definition.RangeName;
                            EmitTable(useSimpleNames, sheet);
                            // Example: "Sales=Book_Sheet1!A1:C10" emits Sales with the range
                            // A1:C10 and records book_sheet1, so Book_Sheet1 is not emitted again
                            // below. When RangeName fails the check, the sheet is emitted under
                            // both names.
                            if (!ErrorContext.fY(definition.RangeName))
                            {
                                definedSheets.R((sheet.SpreadsheetTitle + "_" + sheet.SheetTitle).ToLower(), sheet);
                            }
                            break;
                        }
                    }
                    if (!found)
                    {
                        EmitTable(useSimpleNames, new SheetInfo(tableName));
                    }
                }
			}
			foreach (SheetInfo sheet in sheets)
			{
				// This overwrites the defined name set above, but by this point any defined
				// emission has already happened.
				sheet.TableName = sheet.SpreadsheetTitle + "_" + sheet.SheetTitle;
				if (!definedSheets.ContainsKey(sheet.TableName.ToLower()))
				{
					EmitTable(useSimpleNames, sheet);
				}
			}
		}

		/// <summary>
		/// Pushes one output row per call. TableName goes through GetUniqueTableName with the
		/// shared tableNameCounts, so names stay unique across all rows of one run.
		/// </summary>
		protected internal void EmitTable(bool useSimpleNames, SheetInfo sheet)
		{
			Context.AddOutput("TableName", GetUniqueTableName(sheet.TableName, tableNameCounts, useSimpleNames));
			Context.AddOutput("other:SheetName", sheet.SheetTitle);
			Context.AddOutput("other:RowCount", sheet.RowCount);
			Context.AddOutput("other:ColumnCount", sheet.ColumnCount);
			Context.AddOutput("other:SpreadsheetId", sheet.SpreadsheetId);
			Context.AddOutput("other:SheetId", sheet.SheetId);
			Context.AddOutput("other:Culture", sheet.Culture);
			Context.AddOutput("other:Range", sheet.Range);
			Context.AddOutput("other:IsUserDefine", ErrorContext.fx(sheet.IsUserDefined));
			Context.PushOutput();
		}

		/// <summary>
		/// Holds one DefineTables entry: EmitTables matches TargetName against sheet names, and
		/// RangeName is passed on as the output Range.
		/// </summary>
		public sealed class TableDefinition
		{
			public string TargetName;
			public string RangeName;

			public TableDefinition(string targetName, string rangeName)
			{
				TargetName = targetName;
				RangeName = rangeName;
			}

		}

		/// <summary>
		/// Reads DefineTables as comma-separated name=target entries. Example:
		/// "Sales=Budget_Q1!A1:D20" maps Sales to the target Budget_Q1 with the range A1:D20.
		/// </summary>
		private KeyIndexMap<string, TableDefinition> ParseDefinedTables()
		{
			KeyIndexMap<string, TableDefinition> tables = new KeyIndexMap<string, TableDefinition>();
			string setting = u.GetConnectionProperty("DefineTables");
			if (!ErrorContext.fY(setting))
			{
				string[] entries = ErrorContext.L(setting, true, ",", true);
				if (entries.Length > 0)
				{
					foreach (string entry in entries)
					{
						string[] parts = ErrorContext.L(entry, false, "=", true);
						TableDefinition definition = null;
						if (parts.Length == 2 && !ErrorContext.fY(parts[0]) && !ErrorContext.fY(parts[1]))
						{
                            // "!" wins over "#" when both appear, and the split is made at the
                            // last separator, so a target may contain earlier separators.
                            if (parts[1].Contains("!") || parts[1].Contains("#"))
                            {
                                try
                                {
                                    string separator = "!";
                                    if (!parts[1].Contains("!"))
                                    {
                                        separator = "#";
                                    }
                                    string rangeName = parts[1].Substring(parts[1].LastIndexOf(separator) + 1);
                                    // The A1Range is built only as a check: if the text after the
                                    // separator fails to parse, the whole right side becomes the
                                    // target with no range.
                                    A1Range range = new A1Range(rangeName);
                                    definition = new TableDefinition(parts[1].Substring(0, parts[1].LastIndexOf(separator)),rangeName);
                                }
                                catch (Exception)
                                {
                                    definition = new TableDefinition(parts[1],"");
                                }
                            }
							else
							{
								definition = new TableDefinition(parts[1],"");
							}
						}
						tables.R(parts[0], definition);
					}
				}
			}
			return tables;
		}

		/// <summary>
		/// A repeated name, compared lower-cased, gets the previous count plus one appended.
		/// Example: the first Book_Sheet is returned as it is, the second becomes Book_Sheet1 and
		/// the third Book_Sheet2; names differing only by case are suffixed too.
		/// </summary>
		private string GetUniqueTableName(string name, ObjectMap counts, bool simplify)
		{
			if (simplify)
			{
				name = ErrorContext.fH(name);
			}
			string key = name.ToLower();
			if (counts.ContainsKey(key))
			{
				int count = Convert.ToInt32(counts.O(key)) + 1;
				name = name + count;
				counts.p(key, count);
			}
            counts.p(name.ToLower(), 0);
			return name;
		}

		/// <summary>
		/// Copies the IDs as plain strings so that SendRequest can handle them alongside listing
		/// results.
		/// </summary>
		private ObjectList ToObjectList(ExpressionList<string> values)
		{
			ObjectList list = new ObjectList();
			ItemEnumerator<string> enumerator = values.CreateEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					string value = enumerator.Current;

					list.Add(value);
				}
			}
			finally
			{
				if (enumerator != null)
				{
					((IDisposable)enumerator).Dispose();
				}
			}

			return list;
		}

		public string GetTag()
		{
			return null;
		}

		/// <summary>
		/// Callback for ListResourcesOperation; only rows whose mimetype is the spreadsheet type
		/// are kept, so folders in a listing are dropped.
		/// </summary>
		public override void ProcessRow(Item row)
		{
			nextPageToken = row.GetEntry("NextPageToken");
			if (ErrorContext.EqualsIC(row.GetEntry("mimetype"), "application/vnd.google-apps.spreadsheet"))
			{
				foundSpreadsheets.Add(row);
			}
		}

		/// <summary>
		/// Collects the listing rows gathered by ProcessRow across all pages.
		/// </summary>
		private ObjectList foundSpreadsheets = new ObjectList();
		/// <summary>
		/// Shared by every EmitTable call of one run.
		/// </summary>
		private ObjectMap tableNameCounts = new ObjectMap();
		private ExpressionList<string> folderIds = new ExpressionList<string>();
		private ExpressionList<string> folderNames = new ExpressionList<string>();
		private ExpressionList<string> spreadsheetNames = new ExpressionList<string>();
		private ExpressionList<string> spreadsheetIds = new ExpressionList<string>();
		private bool filterByFolder = false;
		/// <summary>
		/// Stays true until AddSpreadsheets meets a name; it controls name lookups and whether
		/// APIKey use is allowed.
		/// </summary>
		private bool idsOnly = true;
		/// <summary>
		/// These are defaults: SendRequest re-reads both from connection properties before a retry
		/// sequence, and RequestWithRetry doubles the wait after each failure.
		/// </summary>
		private int retryWaitTime = 2000;
		private int remainingRetries = 4;
		private Item[] sheetRows = null;

		/// <summary>
		/// Holds per-sheet values read from the metadata response; EmitTables fills in TableName
		/// and Range.
		/// </summary>
		public sealed class SheetInfo
		{
			public string SpreadsheetId;
			public string SheetId;
			public string Culture;
			public string SpreadsheetTitle;
			public string SheetTitle;
			public string RowCount;
			public string ColumnCount;
			public string Range;
			public string TableName;
			public bool IsUserDefined;
			public SheetInfo()
			{
			}

			/// <summary>
			/// Placeholder for a defined table with no matching sheet, whose other fields stay
			/// null.
			/// </summary>
			public SheetInfo(string tableName)
			{
				this.TableName = tableName;
			}
		}

		public ListTablesOperation() { }
	}
}

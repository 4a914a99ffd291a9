/*
 * Connects SQL-style requests to the Google Sheets v4 and Drive APIs by defining the operations
 * that build each request URL and body, and one class that registers them. The static constructor
 * of ConnectorConfiguration sets connector options, maps operation names to operation types and
 * registers the EFFECTIVEFORMATBACKGROUNDCOLOR function. Before a query runs, SheetsQuerySlicer
 * may split it by spreadsheet id. SelectOperation chooses a values read or a grid-data read,
 * depending on whether that function appears among the selected columns. OAuthOperation copies
 * user-facing options into request keys and copies token fields back. TestConnectionOperation and
 * UpdateOperation build their own requests, and the update sends all changed cells in one
 * batchUpdate POST.
 */
using System;

namespace GoogleSheets {
	/// <summary>
	/// Works in two stages: PrepareRequest copies the options before the request is sent, and
	/// PrepareRecord renames the token fields in each returned record.
	/// </summary>
	internal class OAuthOperation : SheetsOperation {
		protected internal override void PrepareRequest(Item request) {
			// Option values such as AuthMode, ApprovalPrompt, ResponseType and AccessType are
			// upper-cased before they are copied into the lower-case request keys.
			bool missing = ErrorContext.fY(request.GetEntry("AuthMode"));
			if (!missing) {
				request.AddEntry("authmode", request.GetEntry("AuthMode").ToUpper());
			}
			missing = ErrorContext.fY(request.GetEntry("Scope"));
			if (!missing) {
				request.AddEntry("scope", request.GetEntry("Scope"));
			}
			missing = ErrorContext.fY(request.GetEntry("CallbackURL"));
			if (!missing) {
				request.AddEntry("redirect_uri", request.GetEntry("CallbackURL"));
			}
			missing = ErrorContext.fY(request.GetEntry("ApprovalPrompt"));
			if (!missing) {
				request.AddEntry("approval_prompt", request.GetEntry("ApprovalPrompt").ToUpper());
			}
			missing = ErrorContext.fY(request.GetEntry("ResponseType"));
			if (!missing) {
				request.AddEntry("response_type", request.GetEntry("ResponseType").ToUpper());
			}
			missing = ErrorContext.fY(request.GetEntry("AccessType"));
			if (!missing) {
				request.AddEntry("access_type", request.GetEntry("AccessType").ToUpper());
			}
			// APP mode always forces OFFLINE access, overriding any AccessType set above, so the
			// request asks for a refresh token.
			missing = ErrorContext.fY(request.GetEntry("authmode"));
			if (!missing) {
				string authMode = request.GetEntry("authmode");
				// The comparison ignores case, but authmode was already upper-cased when it was
				// copied, so an AuthMode of "app" matches here too.
				missing = !StringHelper.EqualsIgnoreCase(authMode, "APP");
				if (!missing) {
					request.AddEntry("access_type", "OFFLINE");
				}
			}
			missing = ErrorContext.fY(request.GetEntry("OAuthRefreshToken"));
			if (!missing) {
				request.AddEntry("refreshToken", request.GetEntry("OAuthRefreshToken"));
			}
			missing = ErrorContext.fY(request.GetEntry("Verifier"));
			if (!missing) {
				request.AddEntry("code", request.GetEntry("Verifier"));
			}
		}

		/// <summary>
		/// Token response fields are copied to the connection property names, and the prefixed raw
		/// copies are removed.
		/// </summary>
		protected internal override void PrepareRecord(Item record) {
			bool missing = ErrorContext.fY(record.GetEntry("authtoken"));
			if (!missing) {
				record.AddEntry("OAuthAccessToken", record.GetEntry("authtoken"));
				record.Remove("ggl:authtoken");
			}
			missing = ErrorContext.fY(record.GetEntry("refresh_token"));
			if (!missing) {
				record.AddEntry("OAuthRefreshToken", record.GetEntry("refresh_token"));
				record.Remove("ggl:refresh_token");
			}
			missing = ErrorContext.fY(record.GetEntry("expires_in"));
			if (!missing) {
				record.AddEntry("ExpiresIn", record.GetEntry("expires_in"));
				record.Remove("ggl:expires_in");
			}
			missing = ErrorContext.fY(record.GetEntry("url"));
			if (!missing) {
				record.AddEntry("URL", record.GetEntry("url"));
				record.Remove("ggl:url");
			}
		}

	}

	/// <summary>
	/// A single instance is registered as the QuerySlicer option in the static constructor below.
	/// SliceQuery returns either the per-id slices or null.
	/// </summary>
	internal class SheetsQuerySlicer : QueryRewriterBase {
        public SheetsQuerySlicer()
        {
        }
        public EvdeFen.Sql.SQLQuery[] SliceQuery(ConnectionHandle connection, EvdeFen.Sql.SQLQuery query)
        {
		    EvdeFen.Sql.SQLQuery[] slices = SplitBySpreadsheetId(query);
		    return slices;
	    }

	    /// <summary>
	    /// A SELECT on Sheets with SpreadSheetId values in its criteria is split into one query per
	    /// id. Single quotes are doubled, so O'Hara becomes 'O''Hara'. Any other query returns null
	    /// and is not split.
	    /// </summary>
	    private EvdeFen.Sql.SQLQuery[] SplitBySpreadsheetId(EvdeFen.Sql.SQLQuery query)
        {
            EvdeFen.Sql.SQLQuery[] slices = null;
            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            // Both tests must pass: the statement is a SELECT and its table name equals "Sheets"
            // under EqualsIC.
            if (parser.GetStatementType() == EvdeFen.Sql.StatementType.SELECT && ErrorContext.EqualsIC(query.GetQuery().GetStatement().GetTableName(), "Sheets"))
            {
                EvdeFen.Sql.SqlQueryStatement select = query.GetQuery().GetSelect();
                if (select.GetCriteria() != null)
                {
                    ExpressionList<string> ids = new ExpressionList<string>();
                    // The values found for SpreadSheetId in the criteria are gathered into ids. If
                    // none are found, the count check below fails and the method returns null, so
                    // the query is not split.
                    SqlApiHelpers.CollectInValues(select.GetCriteria(), ids, "SpreadSheetId");
                    if (ids.GetCount() > 0)
                    {
                        // Slice i is built from ids item i, so the slices keep the order in which
                        // the ids were collected.
                        slices = new EvdeFen.Sql.SQLQuery[ids.GetCount()];
                        for (int i = 0; i < ids.GetCount(); i++)
                        {
                            string id = ids.ItemAt(i);
                            // A null id stays null, and C# concatenates null as an empty string,
                            // so that slice becomes WHERE SpreadSheetId=''.
                            string quotedId = id == null ? null : id.Replace("'", "''");
                            // Each slice is rebuilt as SELECT * with only the id condition, so the
                            // original column list and any other criteria are not carried into it.
                            slices[i] = new EvdeFen.Sql.SQLQuery(EvdeFen.Sql.SqlParser.Parse("SELECT * FROM Sheets WHERE SpreadSheetId='" + quotedId + "'"), 1);
                        }
                        return slices;
                    }
                }
            }
            return null;
        }
    }

	/// <summary>
	/// Builds the read request for a sheet. colorColumns is filled from the query's formula columns
	/// before the URL shape is chosen.
	/// </summary>
	internal class SelectOperation : IteratorReadOperation {
		public override void BuildRequest() {
			// Without EffectiveFormatBackgroundColor columns, plain values are read from the
			// /values endpoint. With them, grid data is fetched, with a field mask limited to
			// formatted values and background colours.
			Url = "https://sheets.googleapis.com/v4/spreadsheets/"+((SheetsConnection)this).GetSpreadsheetId();
			// This call must come before CreatePipeline and the branch below, because both read
			// colorColumns.
			this.CollectColorColumns();
			this.ResponseStep = SheetsConnection.CreatePipeline(this.colorColumns);
            if (this.colorColumns.B() == 0)
            {
            	this.Url += "/values/";
	    	    this.d.BuildFiltersOnce();
				this.RepeatElement = "/json/values";
            }
            else
            {
            	this.Url += "?includeGridData=true&ranges=";
	    	    this.RepeatElement = "/json/sheets/data/rowData";
            }
            // The query string is always built, but only the values path appends it. The grid-data
            // path appends prettyPrint and the field mask instead.
            string queryString = SheetsConnection.BuildReadQueryString(this.InputItem);
            string fields = ErrorContext.UrlEncode("sheets(data.rowData.values(formattedValue,effectiveFormat.backgroundColor))");
            // The sheet name is single-quoted before the A1 range, giving for example 'My
            // Sheet'!A1:C10.
            this.Url += "'" + ErrorContext.UrlEncode(this.GetSheetName()) + "'" + "!" + this.Range.ToA1Notation() + (this.colorColumns.B() > 0 ? "&prettyPrint=false&fields=" + fields : "?" + queryString);
            // The range is stored in A1 notation after the URL is complete, so the same notation
            // appears in both places.
            InputItem.AddEntry("range", Range.ToA1Notation());
        }

		/// <summary>
		/// Only formula columns whose name equals EffectiveFormatBackgroundColor under EqualsIC are
		/// examined; every other column is ignored. Each enumerator is disposed in a finally block,
		/// even when the cast below throws.
		/// </summary>
		private void CollectColorColumns() {
			EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns = l.GetStatement().GetColumns();
			EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> columnEnumerator = columns.GetEnumerator();
			try
			{
				while (columnEnumerator.MoveNext())
				{
					EvdeFen.Sql.SqlColumn column = columnEnumerator.Current;

					if (column is EvdeFen.Sql.SqlFormulaColumn)
					{
						EvdeFen.Sql.SqlFormulaColumn formula = (EvdeFen.Sql.SqlFormulaColumn)column;
						if (ErrorContext.EqualsIC(column.GetColumnName(), "EffectiveFormatBackgroundColor"))
						{
							EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlExpression> parameterEnumerator = formula.GetParameters().GetEnumerator();
							try
							{
								while (parameterEnumerator.MoveNext())
								{
									EvdeFen.Sql.SqlExpression parameter = parameterEnumerator.Current;

									// Each argument to EffectiveFormatBackgroundColor is taken as
									// a plain column; the lower-cased column maps to the
									// lower-cased alias of the formula.
									string columnName = ((EvdeFen.Sql.SqlGeneralColumn)parameter).GetColumnName();
									// For example, EffectiveFormatBackgroundColor(Name) AS
									// NameColor passes "name" and "namecolor". An argument that is
									// not a SqlGeneralColumn makes the cast above throw.
									this.colorColumns.R(columnName.ToLower(), formula.GetAlias().ToLower());
								}
							}
							finally
							{
								if (parameterEnumerator != null)
								{
									parameterEnumerator.Dispose();
								}
							}
						}
					}
				}
			}
			finally
			{
				if (columnEnumerator != null)
				{
					columnEnumerator.Dispose();
				}
			}
		}

		/// <summary>
		/// Filled by CollectColorColumns and then passed by reference to CreatePipeline, so the
		/// response step sees the same map that decided the URL.
		/// </summary>
		private KeyIndexMap<string, string> colorColumns = new KeyIndexMap<string, string>();
	}

	/// <summary>
	/// Tests a connection in one of two ways. A request with an APIKey fetches spreadsheet metadata
	/// through BuildRequest; any other request goes through table listing or a Drive file listing.
	/// </summary>
	internal class TestConnectionOperation : ValueOperation, IApiMethod {
		public override void Send() {
            // An empty APIKey goes through this branch: with a spreadsheet or folder set, the
            // listing itself is the test; otherwise one spreadsheet file is listed through Drive.
            if (ErrorContext.fY(InputItem.GetEntry("APIKey")))
            {
                // The connection counts as targeted when either the spreadsheet input or the
                // folder connection property passes the check.
                if (!ErrorContext.fY(InputItem.GetEntry("spreadsheet")) || !ErrorContext.fY(u.GetConnectionProperty("folder")))
                {
                    try
                    {
                        this.u.GetTables(null, null, null);
                    }
                    catch (Exception exception)
                    {
                        // Any failure in GetTables is rethrown as an ApiException with code "500"
                        // and the message prefix "Test connection failed".
                        throw new ApiException("500", "Test connection failed " + ErrorContext.ar(exception));
                    }
                }
                else
                {
                    InputItem.AddEntry("limit", "1");
                    InputItem.AddEntry("query", "mimeType='application/vnd.google-apps.spreadsheet'");
                }
                // This runs on both inner branches. ListResourcesOperation therefore runs even
                // after GetTables has succeeded, and it always receives the token as authtoken.
                InputItem.AddEntry("authtoken", InputItem.GetEntry("token"));
                Context.RunForRows(new ListResourcesOperation(), this.InputItem);
            }
            else
				base.Send();
        }

        public override void BuildRequest()
        {
            // {0} and {1} are placeholders. Below, the spreadsheet id and the APIKey are passed
            // for them, in that order.
            Url = "https://sheets.googleapis.com/v4/spreadsheets/{0}?includeGridData=false&key={1}";
            string spreadsheetId;
            try
            {
                // Only the first spreadsheet value is used; a missing value fails with the APIKey
                // message.
                spreadsheetId = ErrorContext.KY(InputItem.GetEntry("spreadsheet"), ",")[0];
            }
            catch (Exception)
            {
                throw new ApiException("500", "You must specify at least one Spreadsheet Id while using the APIKey authentication.");
            }
            Url = ErrorContext.KM(Url, spreadsheetId, InputItem.GetEntry("APIKey"));
        }
	}
	/// <summary>
	/// Turns the rows of an UPDATE into one values batchUpdate POST whose body holds one
	/// single-cell entry per non-null value.
	/// </summary>
	internal class UpdateOperation : PatchOperation, IApiMethod, IDescribed {
		public override void BuildRows() {
			// Filters are built before the id conditions are read, so BuildRowParams receives the
			// id values taken from the WHERE clause.
			this.d.BuildFiltersOnce();
			this.HandleRows(ConnectionHelpers.BuildRowParams(l, "id", this.d.GetConditions().m("id").q()));
		}

		/// <summary>
		/// Each non-Id column becomes its own one-cell range in one batchUpdate. With ROWS, column
		/// 3 of row id 5 is C5. Otherwise the id gives the column letter and the column ordinal
		/// gives the row.
		/// </summary>
		public override void HandleRows(Item[] rows) {
			string orientation = InputItem.GetEntry("Orientation");
			BatchBuilder batch = new BatchBuilder();
			// The top-level options are written once, before any per-cell data entries are added.
			batch.h("/json/includeValuesInResponse", "true", CategoryCatalog<CategoryKind>.y);
			batch.h("/json/valueInputOption", InputItem.GetEntry("ValueInputOption"), (CategoryCatalog<CategoryKind>.G));
			batch.h("/json/responseValueRenderOption", InputItem.GetEntry("ValueRenderOption"), CategoryCatalog<CategoryKind>.G);
			batch.h("/json/responseDateTimeRenderOption", InputItem.GetEntry("DateTimeRenderOption"), CategoryCatalog<CategoryKind>.G);
			Url = "https://sheets.googleapis.com/v4/spreadsheets/" + GetSpreadsheetId() + "/values:batchUpdate";
			// The index runs across all rows rather than restarting for each row. For example, two
			// rows with two non-null columns each fill data[0] to data[3].
			int index = 0;
			foreach (Item row in rows) {
				Item parameters = ApiRequestFactory.K();
				ConnectionHelpers.CopyParameters(row, parameters);
				SheetsConnection.RecordErrors(parameters, this.updateRows);
				string[] columns = ErrorContext.aw(row.GetNames());
				foreach (string column in columns) {
					if (!ErrorContext.EqualsIC(column, "Id")) {
						// In the non-ROWS case, id 2 with column ordinal 4 gives B4, because
						// ToColumnLetters takes a zero-based index and id 2 minus 1 is the second
						// letter.
						string cell = (ErrorContext.EqualsIC(orientation, "ROWS") ? (A1Range.ToColumnLetters(this.GetColumnOrdinal(column) - 1) + row.GetEntry("id")) :
							(A1Range.ToColumnLetters(ErrorContext.ToInt(row.GetEntry("id"), 0) - 1) + this.GetColumnOrdinal(column)));
						string reference = "'" + this.GetSheetName() + "'!" + cell;
						// This check reads the lower-case "orientation" entry, not the
						// "Orientation" entry read above. When it equals COLUMNS, the reference is
						// rebuilt from the id and the column ordinal, and the cell computed above
						// is replaced.
						if (ErrorContext.EqualsIC(InputItem.GetEntry("orientation"), "COLUMNS")) {
							reference = "'" + this.GetSheetName() + "'!" + A1Range.ToColumnLetters(ErrorContext.PM(row.GetEntry("id")) - 1) + this.GetColumnOrdinal(column);
						}
						// Range expansion is requested for every non-Id column, even one whose
						// value is null and is skipped below.
						this.ExpandRangeIfNeeded(row, column);
						string value = row.GetEntry(column);
						string formatted = value == null ? null : ConnectionHelpers.FormatDate(InputItem, value);
						// Null values are skipped and do not take a data index, so the indices
						// stay contiguous.
						if (value != null) {
							batch.h("/json/data[" + index + "]/range", reference, (CategoryCatalog<CategoryKind>.G));
							// majorDimension is sent exactly as the Orientation entry holds it,
							// with no upper-casing.
							batch.h("/json/data[" + index + "]/majorDimension", orientation, (CategoryCatalog<CategoryKind>.G));
							batch.h("/json/data[" + index + "]/values[0][0]", formatted, (CategoryCatalog<CategoryKind>.G));
							index++;
						}
					}
				}
			}
			// The whole JSON body is placed in postdata only after every row has been processed,
			// so exactly one POST carries all the cells.
			InputItem.AddEntry("postdata", batch.ToString());
			HttpMethod = "POST";
			RepeatElement = "/json/";
			InputItem.AddEntry("header", "false");
		}

		public override void PatchRow(Item row) {
		}

		/// <summary>
		/// Each returned row is appended to Records as it is.
		/// </summary>
		public override void FlushRows(Item row) {
			Records.Add(row);
		}
	}

	/// <summary>
	/// Holds the static state that every connection shares: the option set, the map from operation
	/// names to types, and the factory for data access.
	/// </summary>
	internal class ConnectorConfiguration {
        public ConnectorConfiguration()
        {
        }
        public static EvdeFen.Sql.IDataAccess CreateDataAccess(EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.DataAccessOptions options)
        {
            // Delegates to ConnectionHelpers and passes null as the third argument.
            EvdeFen.Sql.IDataAccess access = ConnectionHelpers.CreateDataAccess(connection, options, null);
            return access;
        }

        /// <summary>
        /// Keys are operation names and values are operation types; the static constructor below
        /// fills this map.
        /// </summary>
        public static KeyIndexMap<string, System.Type> operations = new KeyIndexMap<string, System.Type>();
        public static KeyIndexMap<string, System.Type> fallbackOperations = null;

        public static EvdeFen.Sql.DbOptionBuilder optionBuilder = new EvdeFen.Sql.DbOptionBuilder();
        /// <summary>
        /// Runs once, before any static member of this class is first used, so the options and
        /// registrations are in place before the first connection reads them.
        /// </summary>
        static ConnectorConfiguration()
        {
            optionBuilder.Config(EvdeFen.Sql.DbOptions.UseOAuth, "*");
            optionBuilder.Config(EvdeFen.Sql.DbOptions.XAuthProperties, "APIKey");
            optionBuilder.Config(EvdeFen.Sql.DbOptions.HasEmbeddedOAuthToken, true);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.NormalizationOptions, EvdeFen.Sql.NormalizationOption.DEFAULT_NORMALIZATIONS);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.ReportsGMTTime, false);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.CultureName, "Current");
            optionBuilder.Config(EvdeFen.Sql.DbOptions.IsBulkModeSupport, true);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.UseVectorItemsInBatch, true);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.UseNewResultSetPolicy, true);
            // The connector-wide retry wait is 12000 ms. ListTablesOperation falls back to its own
            // 2000 ms when RetryWaitTime is unset.
            optionBuilder.Config(EvdeFen.Sql.DbOptions.RetryWaitTime, 12000);
            // This retry count works with the 12000 ms wait above.
            optionBuilder.Config(EvdeFen.Sql.DbOptions.MaximumRequestRetries, 4);
            // One SheetsQuerySlicer instance is stored in the option set, so every user of these
            // options shares it.
            optionBuilder.Config(EvdeFen.Sql.DbOptions.QuerySlicer, new SheetsQuerySlicer());
            optionBuilder.Config(EvdeFen.Sql.DbOptions.HiddenColumns, new string[] { "Spreadsheet" });
            optionBuilder.Config(EvdeFen.Sql.DbOptions.FlexibleSchema, true);
            optionBuilder.Config(EvdeFen.Sql.DbOptions.ExpandAsteriskColumn, true);
            // The metadata cache reads this list of the kinds a table listing gives in full; none here.
            optionBuilder.Config(EvdeFen.Sql.DbOptions.QueryFullMetadata, new string[0]);

            operations.R("MELMETRO.GOOGLESHEETSADOOPS.OAUTH", typeof(OAuthOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.SELECT", typeof(SelectOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.INSERT", typeof(InsertRowsOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.UPDATE", typeof(UpdateOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.DELETE", typeof(DeleteRowsOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.LISTTABLES", typeof(ListTablesOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.LISTCOLUMNS", typeof(DefineTableOperation));
            // EXECUTEOPERATION maps to the base SheetsOperation, not to a more specific subclass.
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.EXECUTEOPERATION", typeof(SheetsOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.TESTCONNECTION", typeof(TestConnectionOperation));
            operations.R("MELMETRO.GOOGLESHEETSADOOPS.LISTSHEETS", typeof(ListSheetsOperation));
            // The two COREOPS entries are registered in the same map as the connector's own
            // operations.
            operations.R("COREOPS.CREATESCHEMA", typeof(CreateSchemaOperation));
            operations.R("COREOPS.CLEARMETADATACACHE", typeof(ClearMetadataCacheOperation));

            // Registers EFFECTIVEFORMATBACKGROUNDCOLOR, the function that SelectOperation looks
            // for to switch to grid-data reads.
            FunctionRegistry.h(new ConnectorFieldSpec("EFFECTIVEFORMATBACKGROUNDCOLOR", 16, 1, 1, false));
        }
    }
}

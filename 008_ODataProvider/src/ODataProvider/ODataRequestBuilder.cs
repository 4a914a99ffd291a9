/*
 * Builds the outgoing request state for OData write operations and reshapes their responses.
 * Initialize reads connection properties into this object's fields and into the shared RequestData
 * item. Other methods then add key predicates, property name/value/type entries, navigation links
 * and version and format values to that item. ExecuteQueryWithRetry or ExecuteUpdateWithRetry
 * sends it, retrying once with a fresh CSRF token after a 403. The returned rows go to
 * WriteResponseMetadata, which maps prefixed names onto plain column names, converts date-time
 * fields and pushes the result. Initialize must run first, since almost every member reads
 * Context, Connection or RequestData.
 */
using System;
using System.Globalization;
using EvdeFen;
using EvdeFen.Sql;

namespace ODataProvider {
	/// <summary>
	/// Holds per-command settings: flags copied from the connection, date formats and the request
	/// item that accumulates everything sent to the service. Subclasses can override the virtual
	/// key, bind, metadata and CSRF hooks.
	/// </summary>
	internal class ODataRequestBuilder {
		public static readonly int DefaultODataVersion = 3;
		
		
		/// <summary>
		/// Must be called before any other instance member. It binds the command arguments, creates
		/// RequestData, copies connection settings into fields, and for write statements obtains a
		/// CSRF token before returning.
		/// </summary>
		protected internal void Initialize(CommandArguments args)
		{
			this.Context = args;
			// RequestData is created before the format setters below run, because each setter also
			// writes into it.
			this.RequestData = args.CreateItem();
			StringHelper.jL(args.GetVariables(), this.RequestData, false);
			StringHelper.jM(this.RequestData, ErrorXPaths.MessageXPaths, ErrorXPaths.CodeXPaths);
			// The "connection" context property must hold the connection type cast here; any other
			// object makes the cast throw.
			this.Connection = (SharePointConnection2) args.GetContextProperty("connection");
			ConnectionAuthHelper.ApplyConnectionProperties(args, this.RequestData, this.Connection);
			// Each date or time-zone property is applied only when non-empty, so the field
			// defaults stay in effect otherwise.
			bool flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("DateTimeFormat"));
			if ( !flag )
			{
				this.SetDateTimeFormat(this.Connection.GetConnectionProperty("DateTimeFormat"));
			}
			flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("DateFormat"));
			if ( !flag )
			{
				this.SetDateFormat(this.Connection.GetConnectionProperty("DateFormat"));
			}
			flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("DateTimeOffsetFormat"));
			if ( !flag )
			{
				this.SetDateTimeOffsetFormat(this.Connection.GetConnectionProperty("DateTimeOffsetFormat"));
			}
			flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("ServerTimeZone"));
			if ( !flag )
			{
				this.SetTimezone(this.Connection.GetConnectionProperty("ServerTimeZone"));
			}
			// A flag already set to true before Initialize is kept; the connection property can
			// only turn it on, never off.
			flag = this.BindOnNavigations;
			if ( !flag )
			{
				this.BindOnNavigations = this.Connection.GetBoolProperty("BindOnNavigations", false);
			}
			flag = this.OnlyBindOnNavigations;
			if ( !flag )
			{
				this.OnlyBindOnNavigations = this.Connection.GetBoolProperty("OnlyBindOnNavigations", false);
			}
			// The current field value is the default, so a subclass that changes SupportsBinds
			// before Initialize keeps its value unless the connection says otherwise.
			this.SupportsBinds = this.Connection.GetBoolProperty("SupportsBinds", this.SupportsBinds);
			// These three writes repeat what the setters do, so the default formats reach
			// RequestData even when no connection property overrode them.
			this.RequestData.PutValue("datetimeoffsetformat", this.GetDateTimeOffsetFormat());
			this.RequestData.PutValue("datetimeformat", this.GetDateTimeFormat());
			this.RequestData.PutValue("dateformat", this.GetDateFormat());
			// A ServiceUrl set before Initialize wins; only an empty one is filled from the "Url"
			// property.
			flag = !StringHelper.IsNullOrEmpty(this.ServiceUrl);
			if ( !flag )
			{
				this.ServiceUrl = this.Connection.GetConnectionProperty("Url");
				// A slash is appended only when the URL does not already end with one, so "svc"
				// becomes "svc/" while "svc/" is left as it is; a null URL is left null.
				flag = this.ServiceUrl == null || this.ServiceUrl.LastIndexOf("/") == this.ServiceUrl.Length - 1;
				if ( !flag )
				{
					this.ServiceUrl = this.ServiceUrl + "/";
				}
			}
			this.UseIdUrl = this.Connection.GetBoolProperty("useidurl", this.UseIdUrl);
			this.UseETags = this.Connection.GetBoolProperty("useetags", this.UseETags);
			// The connection property is phrased negatively, so ExcludeSelect=true gives
			// IncludeSelect=false and the default of false keeps selects included.
			this.IncludeSelect = !this.Connection.GetBoolProperty("ExcludeSelect", false);
			this.UseCsrfToken = this.Connection.GetBoolProperty("UseCSRFToken", this.UseCsrfToken);
			// A token is fetched only when CSRF is enabled and the parsed statement is UPDATE,
			// INSERT, UPSERT, DELETE or EXEC; SELECT-style statements and a missing parser skip
			// it.
			flag = !this.UseCsrfToken;
			if ( !flag )
			{
				SqlParser parser = (SqlParser) args.GetContextProperty("query");
				flag = parser == null || parser.GetStatement() == null;
				if ( !flag )
				{
					flag = parser.GetStatementType() != StatementType.UPDATE && parser.GetStatementType() != StatementType.INSERT && parser.GetStatementType() != StatementType.UPSERT && parser.GetStatementType() != StatementType.DELETE && parser.GetStatementType() != StatementType.EXEC;
					if ( !flag )
					{
						this.EnsureCsrfToken();
					}
				}
			}
		}
		
		public string GetDateTimeFormat()
		{
			return this.dateTimeFormat;
		}
		
		public string GetDateFormat()
		{
			return this.dateFormat;
		}
		
		public string GetDateTimeOffsetFormat()
		{
			return this.dateTimeOffsetFormat;
		}
		
		/// <summary>
		/// Each setter keeps the private field and the matching RequestData value in step, so it is
		/// only valid once Initialize has created RequestData.
		/// </summary>
		public void SetDateTimeOffsetFormat(string format)
		{
			this.dateTimeOffsetFormat = format;
			this.RequestData.PutValue("datetimeoffsetformat", format);
		}
		
		public void SetDateTimeFormat(string format)
		{
			this.dateTimeFormat = format;
			this.RequestData.PutValue("datetimeformat", format);
		}
		
		public void SetDateFormat(string format)
		{
			this.dateFormat = format;
			this.RequestData.PutValue("dateformat", format);
		}
		
		/// <summary>
		/// The zone is stored both for local conversions (key literals, date-time columns) and in
		/// RequestData under "convertToTimezone".
		/// </summary>
		public void SetTimezone(string timezone)
		{
			this.ConvertToTimezone = timezone;
			this.RequestData.PutValue("convertToTimezone", timezone);
		}

		/// <summary>
		/// Writes item with a comma before it unless X() on the builder is zero or less. With a
		/// non-null seen list, an item already recorded is skipped entirely, so "a","b","a"
		/// contributes "a" and "b" once each; with a null list every call writes.
		/// </summary>
		public static void AppendUniqueItem(string item, CamlStringBuilder builder, ValueList<string> seen)
		{
			bool flag = seen != null && seen.Contains(item);
			if ( !flag )
			{
				flag = seen == null;
				if ( !flag )
				{
					seen.Add(item);
				}
				flag = builder.X() <= 0;
				if ( !flag )
				{
					builder.vQ(",");
				}
				builder.vQ(item);
			}
		}
		
		/// <summary>
		/// Sends the string form of the version chosen by GetODataVersion; a null result would be
		/// sent as an empty value.
		/// </summary>
		protected internal void AddODataVersionHeader(BuilderState state)
		{
			state.PutValue("odataversion", this.GetODataVersion() ?? "");
		}
		
		/// <summary>
		/// An explicit ContentType wins over the table's "other:ContentType" extra info; when both
		/// are empty no "format" value is written at all.
		/// </summary>
		protected internal void AddFormatHeader(BuilderState state, TableInfo table)
		{
			bool flag = StringHelper.IsNullOrEmpty(this.ContentType);
			if ( !flag )
			{
				state.PutValue("format", this.ContentType);
			}
			else
			{
				flag = StringHelper.IsNullOrEmpty(table.GetExtraInfo("other:ContentType"));
				if ( !flag )
				{
					state.PutValue("format", table.GetExtraInfo("other:ContentType"));
				}
			}
		}
		
		/// <summary>
		/// Picks the version string by precedence: an explicit ODataVersionSetting, then the
		/// ODataVersion connection property unless it is "auto" in any case, then a version
		/// detected from response headers, then a version cached by the metadata parser for the
		/// test file or else for the Url, and finally "3.0". For example, with ODataVersion "Auto"
		/// and a detected "4.0", the result is "4.0".
		/// </summary>
		protected internal string GetODataVersion()
		{
			string version = "3.0";
			string result;
			bool flag = StringHelper.IsNullOrEmpty(this.ODataVersionSetting);
			if ( !flag )
			{
				version = this.ODataVersionSetting;
			}
			else
			{
				flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("ODataVersion")) || this.Connection.GetConnectionProperty("ODataVersion").ToUpper().Equals("AUTO");
				if ( !flag )
				{
					version = this.Connection.GetConnectionProperty("ODataVersion");
				}
				else
				{
					flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("_DetectedODataVersion"));
					if ( !flag )
					{
						version = this.Connection.GetConnectionProperty("_DetectedODataVersion");
					}
					else
					{
						// When a test file is configured, only its cached version is consulted;
						// the Url cache is not tried as a fallback.
						flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("HTTPTestFile"));
						if ( !flag )
						{
							flag = StringHelper.IsNullOrEmpty(ODataMetadataParser.GetCachedVersion(this.Connection.GetConnectionProperty("HTTPTestFile")));
							if ( !flag )
							{
								version = ODataMetadataParser.GetCachedVersion(this.Connection.GetConnectionProperty("HTTPTestFile"));
							}
						}
						else
						{
							flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("Url"));
							if ( !flag )
							{
								flag = StringHelper.IsNullOrEmpty(ODataMetadataParser.GetCachedVersion(this.Connection.GetConnectionProperty("Url")));
								if ( !flag )
								{
									version = ODataMetadataParser.GetCachedVersion(this.Connection.GetConnectionProperty("Url"));
								}
							}
						}
					}
				}
			}
			result = version;
			return result;
		}
		
		/// <summary>
		/// Wraps one column in a dictionary and passes no row, so BuildKeyPredicate uses value as
		/// that key's literal, giving a predicate such as Orders(5) for a single key.
		/// </summary>
		protected internal string FormatNavigationId(ColumnMetadata column, string table, double version, string value)
		{
			StringDictionary<string, ColumnMetadata> columns = new StringDictionary<string, ColumnMetadata>();
			columns.O(column.Name, column);
			return this.FormatEntityId(columns, table, version, false, null, value);
		}
		
		/// <summary>
		/// Gets the TableInfo for the named table with the strict flag set, then delegates; the
		/// table's "other:TableHref" supplies the text written before the parenthesis.
		/// </summary>
		protected internal string FormatEntityId(StringDictionary<string, ColumnMetadata> columns, string table, double version, bool ignoreId, BuilderState row, string value)
		{
			TableInfo info = ColumnProvider.Y(this.Context, table, true);
			return this.BuildKeyPredicate(columns, info, version, ignoreId, row, value);
		}
		
		/// <summary>
		/// Produces an entity reference in one of three ways: the row's "id" value when UseIdUrl is
		/// on, ignoreId is false and a row is given; a predicate from the supplied key columns; or
		/// a predicate from the table's own column list read against the row. A single key yields
		/// href(literal); several yield href(Name=literal,...). With href "Orders" and keys OrderId
		/// and Line whose literals are 1 and 2 the result is Orders(OrderId=1,Line=2). An empty
		/// string is returned when nothing is written.
		/// </summary>
		protected internal virtual string BuildKeyPredicate(StringDictionary<string, ColumnMetadata> columns, TableInfo table, double version, bool ignoreId, BuilderState row, string value)
		{
			CamlStringBuilder builder = new CamlStringBuilder();
			int keyCount = 0;
			string href = table.GetExtraInfo("other:TableHref");
			bool flag = !this.UseIdUrl || ignoreId || row == null;
			if ( !flag )
			{
				builder.vQ(row.GetValue("id"));
			}
			else
			{
				flag = columns == null;
				if ( !flag )
				{
					// This first pass only needs to tell a single key from a composite one, so it
					// stops counting once a second key is seen.
					KeyEnumerator keys = columns.b();
					while ( keys.Dn() )
					{
						ColumnMetadata column = columns.e((string) keys.DS());
						flag = !column.IsKey;
						if ( !flag )
						{
							keyCount++;
						}
						flag = keyCount <= 1;
						if ( !flag )
						{
							break;
						}
					}
					keys = columns.b();
					string[] sorted = null;
					flag = !this.SortBinds;
					if ( !flag )
					{
						sorted = new string[keyCount];
					}
					int sortedCount = 0;
					while ( keys.Dn() )
					{
						ColumnMetadata column = columns.e((string) keys.DS());
						flag = !column.IsKey;
						if ( !flag )
						{
							string name = column.InternalColumnName;
							flag = !StringHelper.IsNullOrEmpty(name);
							if ( !flag )
							{
								name = column.Name;
							}
							string dataType = column.InternalDataType;
							flag = !StringHelper.IsNullOrEmpty(dataType);
							if ( !flag )
							{
								dataType = ODataRequestBuilder.GetDataTypeName(column.DataType);
							}
							// Without a row, the value argument is the literal for every key
							// column; with a row, the internal column name is tried first and the
							// plain name second.
							string literal = "";
							flag = row != null;
							if ( !flag )
							{
								literal = value;
							}
							else
							{
								flag = StringHelper.IsNullOrEmpty(column.InternalColumnName);
								if ( !flag )
								{
									literal = row.GetValue(column.InternalColumnName);
								}
								flag = !(literal == null);
								if ( !flag )
								{
									literal = row.GetValue(column.Name);
								}
							}
							// Keys whose name starts with the reserved prefix, or whose literal is
							// empty, are left out of the predicate.
							flag = name.StartsWith("EvdeFen.") || StringHelper.IsNullOrEmpty(literal);
							if ( !flag )
							{
								// Literals are formatted with the configured date, date-time and
								// offset formats and the conversion time zone, so key dates match
								// what the service expects.
								literal = ODataFormatter.FormatLiteralOptions(dataType, literal, version, "", false, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.ConvertToTimezone, true);
								flag = !(builder.X() == 0);
								if ( !flag )
								{
									// The href and opening parenthesis are written only before the
									// first emitted key.
									builder.vQ(href + "(");
								}
								flag = keyCount <= 1;
								if ( !flag )
								{
									flag = this.SortBinds;
									if ( !flag )
									{
										builder.vQ(((builder.X() > 1) ? "," : "") + "").vQ(StringHelper.UrlEncode(name) + "=" + literal);
									}
									else
									{
										// With SortBinds the Name=literal pairs are collected and
										// written after the loop instead of in dictionary order.
										sorted[sortedCount++] = StringHelper.UrlEncode(name) + "=" + literal;
									}
								}
								else
								{
									builder.vQ(literal);
								}
							}
						}
					}
					flag = !this.SortBinds;
					if ( !flag )
					{
						// Ordinal sorting gives a fixed order regardless of how the dictionary
						// enumerates, so "Line=2","OrderId=1" are written as Line=2,OrderId=1.
						Array.Sort(sorted, StringComparer.Ordinal);
						for ( int index = 0;  (index < sorted.Length); index++ ) {
							builder.vQ(((index > 0) ? "," : "") + "").vQ(sorted[index]);
						}
					}
					flag = builder.X() <= 0;
					if ( !flag )
					{
						builder.vQ(")");
					}
				}
				else
				{
					// Without key columns a row is required; key membership then comes from each
					// column's "other:internalkey" extra info instead of ColumnMetadata.IsKey.
					flag = row == null;
					if ( !flag )
					{
						ColumnInfo[] tableColumns = ColumnProvider.W(this.Context, table.GetCatalogName(), table.GetSchemaName(), table.GetTableName());
						for ( int index = 0;  (index < tableColumns.Length); index++ ) {
							ColumnInfo column = tableColumns[index];
							bool isKey = StringHelper.ToBool(column.GetExtraInfo("other:internalkey"), false);
							flag = !isKey;
							if ( !flag )
							{
								keyCount++;
							}
							flag = keyCount <= 1;
							if ( !flag )
							{
								break;
							}
						}
						for ( int index = 0;  (index < tableColumns.Length); index++ ) {
							ColumnInfo column = tableColumns[index];
							bool isKey = StringHelper.ToBool(column.GetExtraInfo("other:internalkey"), false);
							string name = column.GetExtraInfo("other:internalcolumnname");
							flag = !StringHelper.IsNullOrEmpty(name);
							if ( !flag )
							{
								name = column.GetColumnName();
							}
							string dataType = column.GetExtraInfo("other:internaldatatype");
							flag = !StringHelper.IsNullOrEmpty(dataType);
							if ( !flag )
							{
								dataType = ODataRequestBuilder.GetDataTypeName(column.GetDataType());
							}
							string literal = row.GetValue(name);
							flag = !ignoreId;
							if ( !flag )
							{
								literal = row.GetValue(name);
							}
							// A string key missing from the row is written as an empty literal
							// rather than being skipped; other missing keys are skipped by the
							// next check.
							flag = !isKey || literal != null || !dataType.Equals("Edm.String");
							if ( !flag )
							{
								literal = "";
							}
							flag = !isKey || literal == null;
							if ( !flag )
							{
								literal = ODataFormatter.FormatLiteralOptions(dataType, literal, version, "", false, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.ConvertToTimezone, true);
								flag = !(builder.X() == 0);
								if ( !flag )
								{
									builder.vQ(href + "(");
								}
								else
								{
									// A comma goes before every key after the first, because the
									// first one writes the href and parenthesis instead.
									builder.vQ(",");
								}
								flag = keyCount <= 1;
								if ( !flag )
								{
									builder.vQ(StringHelper.UrlEncode(name) + "=" + literal);
								}
								else
								{
									builder.vQ(literal);
								}
							}
						}
						flag = builder.X() <= 0;
						if ( !flag )
						{
							builder.vQ(")");
						}
					}
				}
			}
			return builder.ToString();
		}
		
		/// <summary>
		/// Copies key values from a server id such as a URL ending in Orders(5) or Orders(A=1,B=2)
		/// into the command arguments. It does nothing unless id starts with "http" in any case and
		/// contains '('. The text from just after the first '(' up to the last character is taken
		/// as the key part.
		/// </summary>
		private void ApplyKeyFromId(BuilderState row, CommandArguments args, string id, ColumnResolver columns)
		{
			bool flag = StringHelper.IsNullOrEmpty(id) || !id.ToLower().StartsWith("http") || !(id.IndexOf('(') > -1);
			if ( !flag )
			{
				string keyText = TextHelper.Substring(id, id.IndexOf('(') + 1, id.Length - 1);
				string[] keyParts = StringHelper.jC(keyText, true, ',');
				// One part without '=' is a bare key value, so it is assigned to a single column;
				// anything else is treated as Name=value pairs.
				flag = keyParts.Length != 1 || !(keyParts[0].IndexOf('=') == -1);
				if ( !flag )
				{
					// The bare value goes to the first column for which gi returns true and that
					// has an internal data type; columns without one are passed over by continue.
					for ( int index = 0;  (index < columns.e()); index++ ) {
						flag = !columns.gi(index);
						if ( !flag )
						{
							string dataType = columns.UC(index, "other:internaldatatype");
							flag = !StringHelper.IsNullOrEmpty(dataType);
							if ( !flag )
							{
								continue;
							}
							string enumPrefix = this.GetEnumTypePrefix(dataType, columns.e(index));
							string keyValue = ODataFormatter.ParseLiteral(dataType, keyParts[0], this.GetODataVersionNumber(), enumPrefix);
							// Parsed values are stored under the XML-decoded column name, so later
							// readers of the arguments see the same names the query used.
							args.SetProperty(StringHelper.DecodeXmlName(columns.i(index)), keyValue);
							break;
						}
					}
				}
				else
				{
					string[] parts = keyParts;
					for ( int index = 0;  (index < parts.Length); index++ ) {
						string part = parts[index];
						flag = part.IndexOf('=') <= -1;
						if ( !flag )
						{
							string keyName = TextHelper.Substring(part, 0, part.IndexOf('='));
							string keyValue = TextHelper.Substring(part, part.IndexOf('=') + 1, part.Length);
							ColumnInfo column = null;
							// A pair's name is looked up directly first; failing that, it matches
							// the first column whose internal column name begins with it.
							flag = !columns.e(keyName);
							if ( !flag )
							{
								column = columns.h(keyName);
							}
							else
							{
								for ( int columnIndex = 0;  (columnIndex < columns.e()); columnIndex++ ) {
									string internalName = columns.UC(columnIndex, "other:internalcolumnname");
									flag = StringHelper.IsNullOrEmpty(internalName) || internalName.IndexOf(keyName) != 0;
									if ( !flag )
									{
										column = columns.e(columnIndex);
										break;
									}
								}
							}
							// Pairs whose column cannot be found or has no internal data type are
							// dropped without error.
							flag = column == null || StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:internaldatatype"));
							if ( !flag )
							{
								string dataType = column.GetExtraInfo("other:internaldatatype");
								string enumPrefix = this.GetEnumTypePrefix(dataType, column);
								keyValue = ODataFormatter.ParseLiteral(dataType, keyValue, this.GetODataVersionNumber(), enumPrefix);
								args.SetProperty(StringHelper.DecodeXmlName(column.GetColumnName()), keyValue);
							}
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Returns the text before ".Edm." for columns flagged "other:isenumeration", and ""
		/// otherwise. For example, "NS.Edm.Color" on an enumeration column gives "NS". A match at
		/// position zero does not count.
		/// </summary>
		private string GetEnumTypePrefix(string dataType, ColumnInfo column)
		{
			string prefix = "";
			bool flag = dataType.IndexOf(".Edm.") <= 0;
			if ( !flag )
			{
				flag = !StringHelper.ToBool(column.GetExtraInfo("other:isenumeration"), false);
				if ( !flag )
				{
					prefix = TextHelper.Substring(dataType, 0, dataType.IndexOf(".Edm."));
				}
			}
			return prefix;
		}
		
		/// <summary>
		/// Finishes one response row and pushes it. A read-only row is copied into the work item.
		/// With remap it then writes values under alias targets and under names with known response
		/// prefixes stripped, and converts date-time columns. Unless the row limit was reached, it
		/// sets extra properties and the paging marker, then calls PushResult.
		/// </summary>
		protected internal virtual void WriteResponseMetadata(BuilderState row, bool remap, StringDictionary<string, string> aliases, string rootName, string nextLink, int count, bool hasMore, int maxRows, StringDictionary<string, string> extras, ValueList<string> dateTimeColumns)
		{
			// Only read-only rows are copied into the work item, and the remapping below also runs
			// only for them.
			bool flag = !row.IsReadOnly();
			if ( !flag )
			{
				this.Context.GetWorkItem().SetReadOnly(true);
				this.Context.GetWorkItem().SetRow(row.GetEntries());
				this.Context.GetWorkItem().SetColumnMap(row.GetColumnMap());
			}
			flag = !remap;
			if ( !flag )
			{
				flag = !row.IsReadOnly();
				if ( !flag )
				{
					NameValueStore values = (NameValueStore) (object) row.GetColumnMap();
					string prefix = !StringHelper.IsNullOrEmpty(rootName) ? rootName.ToLower() : "";
					// For each alias, the source is looked for under content_properties_,
					// properties_, d_results_ and value_ prefixes, then bare. Only the first form
					// found is used, and nothing is written when the alias target already exists.
					KeyEnumerator keys = aliases.b();
					while ( keys.Dn() )
					{
						string key = (string) keys.DS();
						flag = !values.ContainsKey("content_properties_" + key) || values.ContainsKey(aliases.e(key));
						if ( !flag )
						{
							values.s(aliases.e(key), values.r("content_properties_" + key));
						}
						else
						{
							flag = !values.ContainsKey("properties_" + key) || values.ContainsKey(aliases.e(key));
							if ( !flag )
							{
								values.s(aliases.e(key), values.r("properties_" + key));
							}
							else
							{
								flag = !values.ContainsKey("d_results_" + key) || values.ContainsKey(aliases.e(key));
								if ( !flag )
								{
									values.s(aliases.e(key), values.r("d_results_" + key));
								}
								else
								{
									flag = !values.ContainsKey("value_" + key) || values.ContainsKey(aliases.e(key));
									if ( !flag )
									{
										values.s(aliases.e(key), values.r("value_" + key));
									}
									else
									{
										flag = !values.ContainsKey(key) || values.ContainsKey(aliases.e(key));
										if ( !flag )
										{
											values.s(aliases.e(key), values.r(key));
										}
									}
								}
							}
						}
					}
					// The inline list starts with prefixes built from the lower-cased root name,
					// so rows from a named root have those forms stripped before the generic
					// inline-link forms are tried.
					string[] inlinePrefixes = new[]{((prefix + "_results_")), ((prefix + "_")), "link_inline_feed_entry_content_properties_", "link_inline_entry_content_properties_", "link_inline_feed_entry_content_properties_", "link_inline_entry_content_properties_", "link_inline_feed_entry_properties_", "link_inline_entry_properties_", "link_inline_feed_entry_properties_", "link_inline_entry_properties_"};
					string[] rootPrefixes = new[]{"d_results_", "d_", "content_properties_", "properties_"};
					string[] names = row.GetNames();
					// Only the first matching prefix in list order is applied to each name.
					// Because "d_results_" is listed before "d_", the name d_results_Title becomes
					// Title, not results_Title.
					for ( int index = 0;  (index < names.Length); index++ ) {
						string name = names[index];
						flag = StringHelper.IsNullOrEmpty(rootName);
						if ( !flag )
						{
							for ( int prefixIndex = 0;  (prefixIndex < inlinePrefixes.Length); prefixIndex++ ) {
								string candidate = inlinePrefixes[prefixIndex];
								flag = !name.StartsWith(candidate);
								if ( !flag )
								{
									values.s(TextHelper.Substring(name, candidate.Length), values.r(name));
									break;
								}
							}
						}
						else
						{
							// With UseIdUrl the prefixed "id" forms are left under their original
							// names at the root level rather than being stripped.
							flag = !this.UseIdUrl || !name.Equals("content_properties_id") && !name.Equals("properties_id") && !name.Equals("d_results_id") && !name.Equals("value_id");
							if ( !flag )
							{
								continue;
							}
							for ( int prefixIndex = 0;  (prefixIndex < rootPrefixes.Length); prefixIndex++ ) {
								string candidate = rootPrefixes[prefixIndex];
								flag = !name.StartsWith(candidate);
								if ( !flag )
								{
									values.s(TextHelper.Substring(name, candidate.Length), values.r(name));
									break;
								}
							}
						}
					}
				}
				remap = false;
			}
			// Date-time conversion runs on the work item whether or not remapping happened.
			this.ConvertDateTimeFields(this.Context.GetWorkItem(), dateTimeColumns);
			// When maxRows is positive and count has reached it, the extra properties and the
			// next-link marker are not set; the row is still pushed.
			flag = count >= maxRows && maxRows > 0;
			if ( !flag )
			{
				KeyEnumerator keys = extras.b();
				while ( keys.Dn() )
				{
					string key = (string) keys.DS();
					this.Context.SetProperty(key, extras.e(key));
				}
				flag = StringHelper.IsNullOrEmpty(nextLink) || !hasMore;
				if ( !flag )
				{
					// The paging marker joins the row count and the next link with "|", for
					// example a count of 100 gives "100|" followed by the link.
					this.Context.SetProperty("rows@next", count + "|" + nextLink);
				}
			}
			this.Context.PushResult();
		}
		
		/// <summary>
		/// Rewrites each listed column that exists in the row's column map and has a non-empty
		/// value. The value is replaced with the result of DateTimeParser.xy, called with
		/// ConvertToTimezone, followed by Z(""). Names absent from the map are removed from the
		/// caller's list, so the list is changed in place.
		/// </summary>
		private void ConvertDateTimeFields(BuilderState row, ValueList<string> columns)
		{
			int index = 0;
			while ( index < columns.G() )
			{
				string name = columns.Cy(index);
				bool flag = !row.GetColumnMap().ContainsKey(name);
				if ( !flag )
				{
					string text = row.GetValue(name);
					flag = StringHelper.IsNullOrEmpty(text);
					if ( !flag )
					{
						DateTimeParser parsed = DateTimeParser.xy(text, this.ConvertToTimezone);
						row.PutValue(name, parsed.Z(""));
					}
				}
				else
				{
					columns.RemoveAt(index);
					// Decrementing after RemoveAt cancels the increment below, so the element that
					// moved into this position is examined next.
					index--;
				}
				index++;
			}
		}
		
		/// <summary>
		/// Builds a follow-up URL from response header name/value entries matched against the
		/// requested "odata:header_name" entries. A response value equal to a requested header
		/// name, ignoring case, adds responsename=encoded request header value, with pairs joined
		/// by "&amp;". Returns "" when nothing matches.
		/// </summary>
		protected internal static string BuildQueryFromHeaders(BuilderState request, BuilderState response)
		{
			CamlStringBuilder query = new CamlStringBuilder();
			string nameKey = "responseheader:name";
			string valueKey = "responseheader:value";
			string headerNameKey = "odata:header_name";
			string headerValueKey = "odata:header_value";
			string url = "";
			bool flag;
			for ( int responseIndex = 0;  (responseIndex < response.GetIndex(nameKey)); responseIndex++ ) {
				string responseValue = response.GetValueAt(valueKey, responseIndex);
				for ( int headerIndex = 0;  (headerIndex < request.GetIndex(headerNameKey)); headerIndex++ ) {
					flag = !StringHelper.EqualsIgnoreCase(responseValue, request.GetValueAt(headerNameKey, headerIndex));
					if ( !flag )
					{
						string headerValue = request.GetValueAt(headerValueKey, headerIndex);
						flag = StringHelper.IsNullOrEmpty(headerValue);
						if ( !flag )
						{
							query.vQ(((query.X() > 0) ? "&" : "") + "");
							query.vQ(response.GetValueAt(nameKey, responseIndex));
							query.vQ("=");
							query.vQ(StringHelper.UrlEncode(headerValue));
						}
						else
						{
							// A matching request header with an empty value makes the method call
							// V(0) on the query and stop scanning request headers for that
							// response entry.
							query.V(0);
							break;
						}
					}
				}
			}
			flag = query.X() <= 0;
			if ( !flag )
			{
				// The request's "fullurl" is cut at the first occurrence of the first response
				// header name, so an earlier copy of the same parameter is not repeated. Then "?"
				// or "&" is added unless the URL already ends with one.
				url = request.GetValue("fullurl");
				flag = !url.Contains(response.GetValueAt(nameKey, 0));
				if ( !flag )
				{
					url = TextHelper.Substring(url, 0, url.IndexOf(response.GetValueAt(nameKey, 0)));
				}
				flag = url.EndsWith("?") || url.EndsWith("&");
				if ( !flag )
				{
					url += url.Contains("?") ? "&" : "?";
				}
				url += query.ToString();
			}
			return url;
		}
		
		public static string GetDataTypeName(int typeCode)
		{
			return EdmTypeMapper.MapTypeCodeToEdm(typeCode);
		}
		
		public static string GetDataTypeLabel(int typeCode)
		{
			return EdmTypeMapper.MapTypeCodeToClrName(typeCode);
		}
		
		/// <summary>
		/// The filtered navigation columns are serialized into link text first, and that text is
		/// passed with the columns to the JSON entry builder together with the formats, ExcludeType
		/// and time zone.
		/// </summary>
		protected internal string SerializeJson(StringDictionary<string, ColumnMetadata> columns, double version, string schemaNamespace, string entityName, string header, string prefix, string indent)
		{
			string links = this.SerializeEntries(FilterSerializableEntities(columns), "json", "  ", indent);
			return ODataFormatter.BuildJsonEntry(header, links, prefix, schemaNamespace, entityName, columns, version, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.ExcludeType, this.ConvertToTimezone, indent);
		}
		
		/// <summary>
		/// Same flow as SerializeJson but for Atom; ExcludeType is not passed here.
		/// </summary>
		protected internal string SerializeAtom(StringDictionary<string, ColumnMetadata> columns, double version, string schemaNamespace, string entityName, string header, string prefix, string indent)
		{
			string links = this.SerializeEntries(this.FilterSerializableEntities(columns), "application/atom+xml", "  ", indent);
			return ODataFormatter.BuildEntryXml(header, links, prefix, schemaNamespace, entityName, columns, version, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.ConvertToTimezone, indent);
		}
		
		/// <summary>
		/// Collects columns that are navigation columns or name a navigation entity set and carry a
		/// non-empty Caption. Caption holds the linked value here. For navigation columns h(key) is
		/// also called on the dictionary, and for the rest only when OnlyBindOnNavigations is set.
		/// </summary>
		protected internal ItemCollection<ColumnMetadata> FilterSerializableEntities(StringDictionary<string, ColumnMetadata> columns)
		{
			ItemCollection<ColumnMetadata> result = new ItemCollection<ColumnMetadata>();
			KeyEnumerator keys = columns.b();
			while ( keys.Dn() )
			{
				string key = (string) keys.DS();
				ColumnMetadata column = columns.e(key);
				bool flag = !column.IsNavigation && StringHelper.IsNullOrEmpty(column.NavigationEntitySet);
				if ( !flag )
				{
					flag = StringHelper.IsNullOrEmpty(column.Caption);
					if ( !flag )
					{
						result.Add(column);
						flag = !column.IsNavigation;
						if ( !flag )
						{
							columns.h(key);
						}
						else
						{
							flag = !this.OnlyBindOnNavigations;
							if ( !flag )
							{
								columns.h(key);
							}
						}
					}
				}
			}
			return result;
		}
		
		/// <summary>
		/// Walks the statement's columns and keeps those for which columns.e is true, that are
		/// marked navigation or name a navigation entity set, and whose evaluated value is
		/// non-empty. Each kept one becomes a ColumnMetadata whose Remarks is the navigation
		/// property and whose Caption is that value.
		/// </summary>
		protected internal ItemCollection<ColumnMetadata> CollectNavigationColumns(ColumnResolver columns, SqlParser parser)
		{
			ItemCollection<ColumnMetadata> result = new ItemCollection<ColumnMetadata>();
			
			using (SqlCollectionEnum<SqlColumn> columnEnum = parser.GetStatement().GetColumns().GetEnumerator())
			{
				while (columnEnum.MoveNext())
				{
					SqlColumn sqlColumn = columnEnum.Current;
					bool flag = columns.e(sqlColumn.GetColumnName());
					if (flag == false)
						continue;
					ColumnInfo info = columns.h(sqlColumn.GetColumnName());
					flag = !StringHelper.ToBool(info.GetExtraInfo("other:isnavigation"), false) && StringHelper.IsNullOrEmpty(info.GetExtraInfo("other:navigationentityset"));
					if (flag)
						continue;
					flag = StringHelper.IsNullOrEmpty(sqlColumn.GetValueExpr().Evaluate().GetValueAsString("", this.Connection.GetSecondaryCache().O()));
					if (flag)
						continue;
					ColumnMetadata navigation = new ColumnMetadata(info);
					navigation.Remarks = info.GetExtraInfo("other:navproperty");
					navigation.Caption = sqlColumn.GetValueExpr().Evaluate().GetValueAsString("", this.Connection.GetSecondaryCache().O());
					result.Add(navigation);
				}
			}
			return result;
		}
		
		/// <summary>
		/// Turns navigation columns into link text for the request. Each column yields one row,
		/// built in one of four ways. Text that looks like inline data is run through
		/// QueryExecutor2. With UseIdUrl the row holds an id. With SupportsBinds the column is
		/// grouped and written later. Otherwise the row carries the target key value. Grouped
		/// columns are written after all individual ones.
		/// </summary>
		protected internal string SerializeEntries(ItemCollection<ColumnMetadata> columns, string contentType, string indent, string baseIndent)
		{
			CamlStringBuilder builder = new CamlStringBuilder();
			StringDictionary<string, ODataRequestBuilder.NavigationGroup> groups = new StringDictionary<string, ODataRequestBuilder.NavigationGroup>();
			for ( int index = 0;  (index < columns.r()); index++ ) {
				ColumnMetadata column = columns.h(index);
				BuilderState[] rows = new BuilderState[1];
				// Captions containing "#temp" after the first character, or beginning with '<',
				// '[' or '{', are handed to QueryExecutor2; any failure there is rethrown wrapped
				// in ClientException.
				bool flag = column.Caption.ToLower().IndexOf("#temp") <= 0 && column.Caption.IndexOf('<') != 0 && column.Caption.IndexOf('[') != 0 && column.Caption.IndexOf('{') != 0;
				if ( !flag )
				{
					try
					{
						rows = QueryExecutor2.q(this.Connection.GetConnectionHelper(), column.Caption, column.Name, column.InternalColumnName, true, true);
						QueryExecutor2.r(this.Connection.GetConnectionHelper(), column.Caption);
					}
					catch ( System.Exception ex )
					{
						throw new ClientException(ex);
					}
				}
				else
				{
					flag = !this.UseIdUrl;
					if ( !flag )
					{
						BuilderState idRow = this.Context.CreateItem();
						rows[0] = idRow;
						// A caption that is already an absolute http or https URL is used as the
						// id unchanged; anything else is turned into a key predicate for the
						// column's table.
						flag = column.Caption.ToLower().IndexOf("http://") == 0 || column.Caption.ToLower().IndexOf("https://") == 0;
						if ( !flag )
						{
							column.Caption = this.FormatNavigationId(column, column.TableName, this.GetODataVersionNumber(), column.Caption);
						}
						idRow.PutValue("id", column.Caption);
					}
					else
					{
						flag = StringHelper.IsNullOrEmpty(column.Caption);
						if ( !flag )
						{
							flag = !this.SupportsBinds;
							if ( !flag )
							{
								this.AddToNavigationGroup(column, groups);
							}
							else
							{
								string target = column.NavigationReferenceTable;
								flag = !StringHelper.IsNullOrEmpty(target);
								if ( !flag )
								{
									target = column.NavigationEntitySet;
								}
								flag = StringHelper.IsNullOrEmpty(target);
								if ( !flag )
								{
									// Without bind support, the caption is placed under the first
									// column of the target for which gi returns true. The
									// reference table is used if it has one, else the entity set.
									// If neither is set, rows[0] stays null and no link is written
									// for this column.
									ColumnResolver targetColumns = ColumnProvider.V(this.Connection, target);
									for ( int columnIndex = 0;  (columnIndex < targetColumns.e()); columnIndex++ ) {
										flag = !targetColumns.gi(columnIndex);
										if ( !flag )
										{
											rows[0] = this.Context.CreateItem();
											rows[0].PutValue(targetColumns.i(columnIndex), column.Caption);
											break;
										}
									}
								}
							}
						}
					}
				}
				flag = rows[0] == null;
				if ( !flag )
				{
					this.SerializeLinkSet(column, contentType, rows, indent, baseIndent, builder);
				}
			}
			this.SerializeNavigationGroups(builder, groups, contentType, indent, baseIndent);
			string links = builder.ToString();
			return links;
		}
		
		/// <summary>
		/// Adds a column to one group per navigation property. Entity sets, navigation properties
		/// and collection flags are parallel comma lists read position by position, and iteration
		/// stops at the shortest. The column is added only when it has no navigation property list
		/// or BindOnNavigations is set. Columns with the same navigation property share one group.
		/// </summary>
		private void AddToNavigationGroup(ColumnMetadata column, StringDictionary<string, ODataRequestBuilder.NavigationGroup> groups)
		{
			string[] entitySets = StringHelper.jC(column.NavigationEntitySet, true, ',');
			string[] navProperties = StringHelper.jC(column.Remarks, true, ',');
			string[] collectionFlags = null;
			bool flag = navProperties == null || this.BindOnNavigations;
			if ( !flag )
			{
			}
			else
			{
				// Missing collection flags default to a single "false", and missing navigation
				// properties default to the column's internal name, so the loop below runs at
				// least once.
				if ( StringHelper.IsNullOrEmpty(column.NavigationIsCollection) )
				{
					string[] defaults = new[]{"false"};
					collectionFlags = defaults;
				}
				else
				{
					collectionFlags = StringHelper.jC(column.NavigationIsCollection, true, ',');
				}
				flag = !(navProperties == null);
				if ( !flag )
				{
					string[] defaults = new[]{column.InternalColumnName};
					navProperties = defaults;
				}
				// For a navigation column with a reference table, the first key column of that
				// table replaces it and takes its caption, so the bind is expressed in terms of
				// the target's key.
				flag = entitySets.Length <= 0 || !column.IsNavigation || StringHelper.IsNullOrEmpty(column.NavigationReferenceTable);
				if ( !flag )
				{
					ColumnInfo[] targetColumns = ColumnProvider.O((IDataConnection) this.Connection, column.NavigationReferenceTable);
					for ( int index = 0;  (index < targetColumns.Length); index++ ) {
						ColumnInfo target = targetColumns[index];
						flag = !target.GetIsKey();
						if ( !flag )
						{
							ColumnMetadata keyColumn = new ColumnMetadata(target);
							keyColumn.Caption = column.Caption;
							column = keyColumn;
							break;
						}
					}
				}
				int position = 0;
				while ( position < entitySets.Length && position < navProperties.Length && position < collectionFlags.Length )
				{
					flag = !groups.ContainsKey(navProperties[position]);
					ODataRequestBuilder.NavigationGroup group;
					if ( !flag )
					{
						group = (ODataRequestBuilder.NavigationGroup) groups.e(navProperties[position]);
						group.Items.Add(column);
					}
					else
					{
						group = new ODataRequestBuilder.NavigationGroup(entitySets[position], navProperties[position], StringHelper.ToBool(collectionFlags[position], false));
						group.Items.Add(column);
						groups.O(navProperties[position], group);
					}
					position++;
				}
			}
		}
		
		/// <summary>
		/// Writes one link per group, in dictionary order. Each group's items become a bind row
		/// before the link is serialized. JSON links are separated by ",\r\n", and Atom links are
		/// each followed by "\r\n".
		/// </summary>
		private void SerializeNavigationGroups(CamlStringBuilder builder, StringDictionary<string, ODataRequestBuilder.NavigationGroup> groups, string contentType, string indent, string baseIndent)
		{
			KeyEnumerator keys = groups.b();
			while ( keys.Dn() )
			{
				string key = (string) keys.DS();
				ODataRequestBuilder.NavigationGroup group = (ODataRequestBuilder.NavigationGroup) groups.e(key);
				BuilderState[] rows = this.BuildBindPayload(group.EntitySet, group.Items, this.GetODataVersionNumber());
				string link = this.SerializeNavigationLink(group.EntitySet, this.Context, rows, group.NavProperty, group.IsCollection, contentType, indent, baseIndent);
				bool flag = builder.X() <= 0 || !contentType.ToLower().Contains("json");
				if ( !flag )
				{
					builder.vQ(",\r\n");
				}
				builder.vQ(link + (contentType.ToLower().Contains("xml") ? "\r\n" : ""));
			}
		}
		
		/// <summary>
		/// Uses an empty base URL, so references come out relative, such as /Customers(5).
		/// </summary>
		protected internal virtual BuilderState[] BuildBindPayload(string entitySet, ValueList<ColumnMetadata> items, double version)
		{
			return this.BuildBindReferences("", entitySet, items, version);
		}
		
		/// <summary>
		/// Builds a single row whose "odata_bind" value is baseUrl/EntitySet(...). Names are
		/// written before each value only when there is more than one item, so one item gives
		/// /Customers(5) and two give /Orders(OrderId=1,Line=2). Item captions are formatted with
		/// each item's internal data type. It throws when UseIdUrl is on or the entity set is
		/// empty.
		/// </summary>
		protected internal virtual BuilderState[] BuildBindReferences(string baseUrl, string entitySet, ValueList<ColumnMetadata> items, double version)
		{
			bool flag = this.UseIdUrl || StringHelper.IsNullOrEmpty(entitySet);
			BuilderState[] result;
			if ( !flag )
			{
				CamlStringBuilder reference = new CamlStringBuilder();
				reference.vQ(baseUrl + "/" + StringHelper.UrlEncode(entitySet) + "(");
				BuilderState[] rows = new[]{this.Context.CreateItem()};
				bool first = true;
				ColumnEnumerator<ColumnMetadata> enumerator = items.b();
				try
				{
					while ( enumerator.MoveNext() )
					{
						ColumnMetadata item = enumerator.Current;
						reference.vQ((!first ? "," : "") + "" + ((items.G() > 1) ? StringHelper.UrlEncode(item.InternalColumnName) + "=" : "") + ODataFormatter.FormatUrlLiteral(item.InternalDataType, item.Caption, version, "", false));
						first = false;
					}
				}
				finally
				{
					if ( enumerator != null )
					{
						((IDisposable) enumerator).Dispose();
					}
				}
				reference.vQ(")");
				rows[0].PutValue("odata_bind", reference.ToString());
				result = rows;
			}
			else
			{
				throw LocalizedMessages.CreateError("InsertUpdate", "UseIdUrl must be set to true in order to link to an existing record on insert or update.", new object[]{});
			}
			return result;
		}

		/// <summary>
		/// Builds serializable columns from a row. Each field name found in metadata (compared
		/// lower-cased) is copied to a new ColumnMetadata whose Caption is the field's first value,
		/// or "" when null. Collections are stored under their internal name. Non-Edm types with a
		/// dotted name become children of a parent complex column. Other names are stored directly,
		/// with any ".Edm." suffix cut from the type.
		/// </summary>
		protected internal void MapNavigationProperties(StringDictionary<string, ColumnMetadata> result, BuilderState row, StringDictionary<string, ColumnMetadata> metadata, string[] names)
		{
			for ( int index = 0;  (index < names.Length); index++ ) {
				string name = names[index];
				string value = row.GetValueAt(name, 0);
				bool flag = !(value == null);
				if ( !flag )
				{
					value = "";
				}
				flag = metadata.ContainsKey(name.ToLower());
				if ( !flag )
				{
				}
				else
				{
					ColumnMetadata source = (ColumnMetadata) metadata.e(name.ToLower());
					ColumnMetadata column = new ColumnMetadata();
					source.CopyTo(column);
					column.Caption = value;
					string dataType = column.InternalDataType;
					string internalName = column.InternalColumnName;
					flag = !column.IsCollection;
					if ( !flag )
					{
						result.O(column.InternalColumnName, column);
					}
					else
					{
						// Example of the nested case: internal name "Address.City" with type
						// "NS.Edm.String" gives type prefix "NS.". The name does not start with
						// it, so the child is named "City" and the parent "Address", and a new
						// parent gets type "NS".
						flag = dataType.IndexOf("Edm.") == 0 || !(internalName.IndexOf(".") > 0);
						if ( !flag )
						{
							string typePrefix = TextHelper.Substring(dataType, 0, dataType.IndexOf("Edm."));
							ColumnMetadata parent = new ColumnMetadata();
							parent.NavigationTargets = new StringDictionary<string, ColumnMetadata>();
							flag = !internalName.StartsWith(typePrefix);
							if ( !flag )
							{
								string remainder = TextHelper.Substring(internalName, typePrefix.Length);
								column.InternalColumnName = TextHelper.Substring(remainder, remainder.IndexOf(".") + 1);
								parent.Name = TextHelper.Substring(remainder, 0, remainder.IndexOf("."));
							}
							else
							{
								column.InternalColumnName = TextHelper.Substring(internalName, internalName.IndexOf(".") + 1);
								parent.Name = TextHelper.Substring(internalName, 0, internalName.IndexOf("."));
							}
							flag = !result.ContainsKey(parent.InternalColumnName);
							if ( !flag )
							{
								parent = (ColumnMetadata) result.e(parent.InternalColumnName);
								parent.NavigationTargets.O(column.InternalColumnName, column);
							}
							else
							{
								parent.InternalDataType = TextHelper.Substring(dataType, 0, dataType.IndexOf("Edm.") - 1);
								parent.NavigationTargets.O(column.InternalColumnName, column);
								result.O(parent.InternalColumnName, parent);
							}
						}
						else
						{
							flag = dataType.IndexOf("Edm.") <= 0;
							if ( !flag )
							{
								column.InternalColumnName = internalName;
								column.InternalDataType = TextHelper.Substring(dataType, 0, dataType.IndexOf(".Edm."));
								result.O(column.InternalColumnName, column);
							}
							else
							{
								result.O(column.InternalColumnName, column);
							}
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Fills columns (keyed by lower-cased name, which MapNavigationProperties relies on) and
		/// keys (internal name to column name) from a table's column list. names receives the
		/// schema namespace and entity name of the first column, so the table must have at least
		/// one column. Columns whose internal name starts with the reserved prefix are skipped.
		/// </summary>
		protected internal virtual void LoadEntityMetadata(string tableName, CommandArguments args, StringDictionary<string, ColumnMetadata> columns, StringDictionary<string, string> keys, NamedText names)
		{
			TableInfo table = ColumnProvider.Y(args, tableName, true);
			ColumnInfo[] tableColumns = ColumnProvider.W(this.Context, table.GetCatalogName(), table.GetSchemaName(), tableName);
			names.Label = tableColumns[0].GetExtraInfo("other:schemanamespace");
			names.Detail = tableColumns[0].GetExtraInfo("other:entityname");
			ColumnInfo[] list = tableColumns;
			for ( int index = 0;  (index < list.Length); index++ ) {
				ColumnInfo info = list[index];
				ColumnMetadata column = new ColumnMetadata();
				column.Name = info.GetColumnName();
				column.InternalColumnName = info.GetExtraInfo("other:internalcolumnname");
				column.TableName = info.GetTableName();
				bool flag = !column.InternalColumnName.StartsWith("EvdeFen.");
				if ( !flag )
				{
				}
				else
				{
					column.DataType = info.GetDataType();
					column.InternalDataType = info.GetExtraInfo("other:internaldatatype");
					column.SchemaNamespace = info.GetExtraInfo("other:schemanamespace");
					flag = StringHelper.IsNullOrEmpty(info.GetExtraInfo("other:iscollection"));
					if ( !flag )
					{
						column.IsCollection = StringHelper.ToBool(info.GetExtraInfo("other:iscollection"), false);
					}
					column.IsKey = info.GetIsKey();
					flag = !column.IsKey;
					if ( !flag )
					{
						keys.O(column.InternalColumnName, column.Name);
					}
					column.IsNavigation = StringHelper.ToBool(info.GetExtraInfo("other:isnavigation"), false);
					// Navigation details are copied for navigation columns, and for other columns
					// only when they name a navigation property and BindOnNavigations is set.
					flag = !column.IsNavigation && (StringHelper.IsNullOrEmpty(info.GetExtraInfo("other:navproperty")) || !this.BindOnNavigations);
					if ( !flag )
					{
						column.NavigationEntitySet = info.GetExtraInfo("other:navigationentityset");
						column.NavigationIsCollection = info.GetExtraInfo("other:naviscollection");
						column.Remarks = info.GetExtraInfo("other:navproperty");
					}
					columns.O(column.Name.ToLower(), column);
				}
			}
		}
		
		/// <summary>
		/// Writes one link per entity set listed on the column, using the navigation property and
		/// collection flag at the same position. A navigation column without navigation properties
		/// falls back to its internal name. JSON links are comma-separated, and Atom links end with
		/// "\r\n".
		/// </summary>
		protected internal void SerializeLinkSet(ColumnMetadata column, string contentType, BuilderState[] rows, string indent, string baseIndent, CamlStringBuilder builder)
		{
			string[] entitySets = StringHelper.jC(column.NavigationEntitySet, true, ',');
			string[] navProperties = StringHelper.jC(column.Remarks, true, ',');
			bool flag = navProperties != null || !column.IsNavigation;
			if ( !flag )
			{
				string[] defaults = new[]{column.InternalColumnName};
				navProperties = defaults;
			}
			string[] flags = null;
			if ( StringHelper.IsNullOrEmpty(column.NavigationIsCollection) )
			{
				string[] defaults = new[]{"false"};
				flags = defaults;
			}
			else
			{
				flags = StringHelper.jC(column.NavigationIsCollection, true, ',');
			}
			string[] collectionFlags = flags;
			for ( int index = 0;  (index < entitySets.Length); index++ ) {
				string link = this.SerializeNavigationLink(entitySets[index], this.Context, rows, navProperties[index], StringHelper.ToBool(collectionFlags[index], false), contentType, indent, baseIndent);
				flag = builder.X() <= 0 || !contentType.ToLower().Contains("json");
				if ( !flag )
				{
					builder.vQ(",\r\n");
				}
				builder.vQ(link + (contentType.ToLower().Contains("xml") ? "\r\n" : ""));
			}
		}
		
		/// <summary>
		/// Serializes one navigation property for the given rows. With bind support, each row
		/// becomes a reference: its "id" when UseIdUrl is on, otherwise its "odata_bind" value,
		/// otherwise a key predicate when HasAllKeyColumns passes. Any other row is written inline
		/// as a full entity. Inline entries are wrapped first, then references are appended after
		/// them.
		/// </summary>
		private string SerializeNavigationLink(string entitySet, CommandArguments args, BuilderState[] rows, string navProperty, bool isCollection, string contentType, string indent, string baseIndent)
		{
			double version = this.GetODataVersionNumber();
			CamlStringBuilder builder = new CamlStringBuilder();
			NamedText names = new NamedText();
			StringDictionary<string, ColumnMetadata> columns = new StringDictionary<string, ColumnMetadata>();
			StringDictionary<string, string> keys = new StringDictionary<string, string>();
			bool loaded = false;
			ItemCollection<string> references = new ItemCollection<string>();
			string relatedNamespace = "http://docs.oasis-open.org/odata/ns";
			// The related-link namespace depends on the version number: versions below 4 use the
			// older one.
			bool flag = !(version < 4);
			if ( !flag )
			{
				relatedNamespace = "http://schemas.microsoft.com/ado/2007/08/dataservices";
			}
			for ( int index = 0;  (index < rows.Length); index++ ) {
				flag = !this.SupportsBinds || !this.UseIdUrl || StringHelper.IsNullOrEmpty(rows[index].GetValueAt("id", 0));
				if ( !flag )
				{
					references.Add(rows[index].GetValueAt("id", 0));
				}
				else
				{
					flag = !this.SupportsBinds || this.UseIdUrl || StringHelper.IsNullOrEmpty(rows[index].GetValueAt("odata_bind", 0));
					if ( !flag )
					{
						references.Add(rows[index].GetValueAt("odata_bind", 0));
					}
					else
					{
						flag = !this.SupportsBinds || this.UseIdUrl || !this.HasAllKeyColumns(entitySet, rows[index]);
						if ( !flag )
						{
							string id = this.FormatEntityId(null, entitySet, this.GetODataVersionNumber(), false, rows[index], "");
							references.Add(id);
						}
						else
						{
							flag = loaded;
							if ( !flag )
							{
								// The target's metadata is loaded at most once per call, on the
								// first row that needs inline serialization.
								this.LoadEntityMetadata(entitySet, args, columns, keys, names);
							}
							loaded = true;
							string[] fieldNames = rows[index].GetNames();
							// Atom inline entries are indented six spaces deeper than the link, to
							// sit inside the link, inline and feed wrappers; JSON ones two spaces
							// deeper.
							string entry = this.SerializeEntity(rows[index], contentType, version, names, columns, keys, fieldNames, "", contentType.Equals("application/atom+xml") ? indent + "      " : indent + "  ");
							flag = builder.X() <= 0 || StringHelper.IsNullOrEmpty(entry);
							if ( !flag )
							{
								flag = !contentType.ToLower().Contains("json");
								if ( !flag )
								{
									builder.vQ(",\r\n");
								}
								else
								{
									builder.vQ("\r\n");
								}
							}
							builder.vQ(entry);
						}
					}
				}
			}
			bool hasEntries = false;
			flag = StringHelper.IsNullOrEmpty(builder.ToString());
			if ( !flag )
			{
				hasEntries = true;
				flag = !contentType.Equals("application/atom+xml");
				if ( !flag )
				{
					// Atom wraps inline entries in link, m:inline and feed elements. AS(0, ...) is
					// called with the opening text, and the closing text is appended after the
					// entries.
					string[] parts = new[]{indent, "<link rel=\"", relatedNamespace, "/related/", navProperty, "\" type=\"application/atom+xml;type=", isCollection ? "feed" : "entry", "\" title=\"", navProperty, "\">\r\n", indent, "  <m:inline>\r\n", indent, "    <feed>\r\n"};
					builder.AS(0, string.Concat(parts));
					parts = new[]{"\r\n", indent, "    </feed>\r\n", indent, "  </m:inline>\r\n", indent, "</link>"};
					builder.vQ(string.Concat(parts));
				}
				else
				{
					// JSON writes "navProperty": with a bracket only for collections, so a single
					// inline entry becomes the property's value.
					string[] parts = new[]{indent, "\"", navProperty, "\": ", isCollection ? "[" : "", "\r\n"};
					builder.AS(0, string.Concat(parts));
					builder.vQ(isCollection ? "\r\n" + indent + "]" : "");
				}
			}
			for ( int index = 0;  (index < references.r()); index++ ) {
				flag = !contentType.Equals("application/atom+xml");
				if ( !flag )
				{
					// In Atom, a newline goes before every reference after the first, and before
					// the first one too when inline entries precede it.
					flag = (index != 0 || !hasEntries) && !(index > 0);
					if ( !flag )
					{
						builder.vQ("\r\n");
					}
					string[] parts = new[]{indent, "<link rel=\"", relatedNamespace, "/related/", navProperty, "\" type=\"application/atom+xml;type=entry\" href=\"", references.h(index), "\" title=\"", navProperty, "\"/>"};
					builder.vQ(string.Concat(parts));
				}
				else
				{
					flag = !(index == 0);
					if ( !flag )
					{
						flag = !hasEntries;
						if ( !flag )
						{
							builder.vQ(",\r\n");
						}
						string[] parts = new[]{indent, "\"", navProperty, "@odata.bind\": ", isCollection ? "[\r\n" : ""};
						builder.vQ(string.Concat(parts));
					}
					else
					{
						builder.vQ(",\r\n");
					}
					builder.vQ(indent + "  \"" + references.h(index) + "\"");
					flag = index != references.r() - 1 || !isCollection;
					if ( !flag )
					{
						builder.vQ("\r\n  ]");
					}
				}
			}
			return builder.ToString();
		}
		
		/// <summary>
		/// Returns false as soon as a key column's GetIndex in the row is not exactly 1, or a
		/// non-key column's is 1 or more. So it is true only when the row has each key once and no
		/// other table column. The column list comes from ColumnProvider.n for the table's catalog
		/// and schema.
		/// </summary>
		protected internal virtual bool HasAllKeyColumns(string tableName, BuilderState row)
		{
			bool complete = true;
			TableInfo table = ColumnProvider.Y(this.Context, tableName, true);
			ColumnInfo[] tableColumns = ColumnProvider.n(this.Connection, table.GetCatalogName(), table.GetSchemaName(), tableName);
			ColumnInfo[] list = tableColumns;
			for ( int index = 0;  (index < list.Length); index++ ) {
				ColumnInfo column = list[index];
				bool flag = !column.GetIsKey() || row.GetIndex(column.GetColumnName()) == 1;
				if ( !flag )
				{
					complete = false;
					break;
				}
				flag = column.GetIsKey() || row.GetIndex(column.GetColumnName()) < 1;
				if ( !flag )
				{
					complete = false;
					break;
				}
			}
			return complete;
		}

		protected internal string SerializeEntity(BuilderState row, string contentType, double version, NamedText names, StringDictionary<string, ColumnMetadata> columns, StringDictionary<string, string> keys, string[] fieldNames, string prefix, string indent)
		{
			return this.SerializeEntityPayload(row, contentType, version, names, columns, keys, fieldNames, "", prefix, indent);
		}
		
		/// <summary>
		/// Maps the row through MapNavigationProperties, then picks Atom only for the exact content
		/// type "application/atom+xml"; every other value, including "application/json", produces
		/// JSON.
		/// </summary>
		protected internal string SerializeEntityPayload(BuilderState row, string contentType, double version, NamedText names, StringDictionary<string, ColumnMetadata> columns, StringDictionary<string, string> keys, string[] fieldNames, string header, string prefix, string indent)
		{
			string entry = "";
			StringDictionary<string, ColumnMetadata> mapped = new StringDictionary<string, ColumnMetadata>();
			this.MapNavigationProperties(mapped, row, columns, fieldNames);
			bool flag = !contentType.Equals("application/atom+xml");
			if ( !flag )
			{
				entry = this.SerializeAtom(mapped, version, names.Label, names.Detail, header, prefix, indent);
			}
			else
			{
				entry = this.SerializeJson(mapped, version, names.Label, names.Detail, header, prefix, indent);
			}
			return entry;
		}
		
		/// <summary>
		/// Numeric form of GetODataVersion, converted by StringHelper.R with 3 and the invariant
		/// culture. Callers compare it with 4 and pass it to the literal formatters.
		/// </summary>
		protected internal double GetODataVersionNumber()
		{
			return StringHelper.R(this.GetODataVersion(), 3d, CultureInfo.InvariantCulture);
		}
		
		/// <summary>
		/// Atom is the default. An explicit ContentType is used as given. Otherwise JSON is chosen
		/// when either the table's content type or the connection's DataFormat is "JSON" in any
		/// case.
		/// </summary>
		protected internal string GetContentType(TableInfo table)
		{
			string contentType = "application/atom+xml";
			bool flag = this.ContentType.Equals("");
			if ( !flag )
			{
				contentType = this.ContentType;
			}
			else
			{
				string tableFormat = table.GetExtraInfo("other:ContentType");
				string dataFormat = this.Connection.GetConnectionProperty("DataFormat");
				flag = (StringHelper.IsNullOrEmpty(tableFormat) || !TextHelper.EqualsIgnoreCase(tableFormat, "JSON")) && (StringHelper.IsNullOrEmpty(dataFormat) || !TextHelper.EqualsIgnoreCase(dataFormat, "JSON"));
				if ( !flag )
				{
					contentType = "application/json";
				}
			}
			return contentType;
		}
		
		protected internal void ExecuteInsert(CommandArguments args, StringDictionary<string, ColumnInfo> properties, ConnectionCommandBase command, string entitySetName, string url, string id, string indent)
		{
			SqlParser parser = (SqlParser) args.GetContextProperty("query");
			TableInfo table = ColumnProvider.Y(args, parser.GetStatement().GetTableName(), true);
			ColumnResolver columns = ColumnProvider.Y((IDataConnection) this.Connection, table.GetCatalogName(), table.GetSchemaName(), parser.GetStatement().GetTableName());
			this.RequestData.PutValue("entityname", columns.UC(0, "other:entityname"));
			this.RequestData.PutValue("schemanamespace", columns.UC(0, "other:schemanamespace"));
			this.RequestData.PutValue("parentType", "Singleton");
			this.AddLinkBindings(parser, columns, table, indent, properties);
			string href = table.GetExtraInfo("other:TableHref");
			string entitySet = "";
			bool flag = StringHelper.IsNullOrEmpty(url);
			if ( !flag )
			{
				this.RequestData.PutValue("url", url);
			}
			else
			{
				// Without an explicit URL, an absolute href is split at its last slash after
				// dropping a trailing one. For example, a href ending in /svc/Orders/ gives a URL
				// ending in /svc and the entity set "Orders".
				flag = StringHelper.IsNullOrEmpty(href) || !href.StartsWith("http");
				if ( !flag )
				{
					flag = !href.EndsWith("/");
					if ( !flag )
					{
						href = TextHelper.Substring(href, 0, href.Length - 1);
					}
					this.RequestData.PutValue("url", TextHelper.Substring(href, 0, href.LastIndexOf("/")));
					entitySet = TextHelper.Substring(href, href.LastIndexOf("/") + 1);
				}
			}
			flag = !StringHelper.IsNullOrEmpty(entitySet);
			if ( !flag )
			{
				// A relative or missing href leaves the entity set to entitySetName, or to the
				// table name when that is empty.
				entitySet = !StringHelper.IsNullOrEmpty(entitySetName) ? entitySetName : table.GetTableName();
			}
			this.RequestData.PutValue("entityset", entitySet);
			// id must not be null. An empty id is replaced by a predicate built from the key
			// values already placed in RequestData.
			this.RequestData.PutValue("id", !id.Equals("") ? id : this.FormatEntityId(null, table.GetTableName(), this.GetODataVersionNumber(), false, this.RequestData, ""));
			flag = !this.UseETags || StringHelper.IsNullOrEmpty(args.GetVariable("etag"));
			if ( !flag )
			{
				this.RequestData.PutValue("etag", this.EncodeEtag(args.GetVariable("etag")));
			}
			this.AddODataVersionHeader(this.RequestData);
			this.AddFormatHeader(this.RequestData, table);
			this.RequestData.PutValue("excludetype", string.Concat(this.ExcludeType));
			this.RequestData.PutValue("useidurl", string.Concat(this.UseIdUrl));
			this.RequestData.PutValue("odataversion", string.Concat(this.GetODataVersionNumber()));
			BuilderState[] results = this.ExecuteQueryWithRetry(command);
			string newId = "";
			flag = results.Length <= 0;
			if ( !flag )
			{
				// With UseIdUrl and no id in the response, the new record's reference is rebuilt
				// from the response's key columns, with ignoreId true so the id path is bypassed.
				// Without UseIdUrl, the keys in the returned id are copied into args instead.
				flag = !this.UseIdUrl || !StringHelper.IsNullOrEmpty(results[0].GetValue("id"));
				if ( !flag )
				{
					newId = this.BuildKeyPredicate(null, table, this.GetODataVersionNumber(), true, results[0], "");
				}
				else
				{
					flag = this.UseIdUrl || StringHelper.IsNullOrEmpty(results[0].GetValue("id"));
					if ( !flag )
					{
						this.ApplyKeyFromId(results[0], args, results[0].GetValue("id"), columns);
					}
				}
			}
			StringDictionary<string, string> extras = new StringDictionary<string, string>();
			flag = !this.UseIdUrl || StringHelper.IsNullOrEmpty(newId);
			if ( !flag )
			{
				extras.O("id", newId);
			}
			flag = results.Length <= 0;
			if ( !flag )
			{
				this.Context.SetProperty("@affectedrows", "1");
				this.Context.PushResult();
				this.WriteResponseMetadata(results[0], true, new StringDictionary<string, string>(), "", "", 1, false, 0, extras, new ValueList<string>());
			}
		}
		
		/// <summary>
		/// Adds a property entry for each statement column for which columns.e returns true, then
		/// serializes the statement's navigation columns and stores the result under "link". The
		/// statement enumerator is disposed even when a column fails.
		/// </summary>
		public virtual void AddLinkBindings(SqlParser parser, ColumnResolver columns, TableInfo table, string indent, StringDictionary<string, ColumnInfo> properties)
		{
			SqlCollectionEnum<SqlColumn> columnEnum = parser.GetStatement().GetColumns().GetEnumerator();
			try
			{
				while (columnEnum.MoveNext())
				{
					SqlColumn sqlColumn = columnEnum.Current;
					bool flag = !columns.e(sqlColumn.GetColumnName());
					if ( !flag )
					{
						string value = this.GetColumnValueString(sqlColumn, sqlColumn.GetValueExpr().Evaluate());
						this.AddPropertyFields(columns.h(sqlColumn.GetColumnName()), value, table, indent, properties);
					}
				}
			}
			finally
			{
				if ( columnEnum != null )
				{
					((IDisposable) columnEnum).Dispose();
				}
			}
			string links = this.SerializeEntries(this.CollectNavigationColumns(columns, parser), this.GetContentType(table), "  ", indent);
			this.RequestData.PutValue("link", links);
		}
		
		/// <summary>
		/// Returns the column value as text. BinaryStream content is read in 1024-byte chunks until
		/// Ux returns -1, passed through StringHelper.jP and bu into blobText, and V(0) is called
		/// once the text is taken. SourceStream content is Base64-encoded. Null values give "".
		/// </summary>
		protected internal string GetColumnValueString(SqlColumn column, SqlValue value)
		{
			string text = null;
			bool flag = !(value.GetOriginalValue() is BinaryStream);
			if ( !flag )
			{
				BinaryStream stream = (BinaryStream) value.GetOriginalValue();
				int count = 0;
				// readBuffer and blobText are instance fields shared by every call, so two calls
				// on the same instance must not run at once.
				while ( (count = stream.Ux(this.readBuffer, 0, 1024)) != -1 )
				{
					this.blobText.vQ(StringHelper.bu(StringHelper.jP(this.readBuffer, 0, count)));
				}
				text = this.blobText.ToString();
				this.blobText.V(0);
			}
			else
			{
				flag = !(value.GetOriginalValue() is SourceStream);
				if ( !flag )
				{
					text = StringHelper.ToBase64(((SourceStream)value.GetOriginalValue()).a());
				}
				else
				{
					text = column.IsValueNull() || value.IsNull() ? "" : value.GetValueAsString("", this.Connection.GetSecondaryCache().O());
				}
			}
			return text;
		}
		
		/// <summary>
		/// Appends one "propertyname#", "propertyvalue#" and "propertytype#" entry for a column.
		/// The type falls back to the Edm name of the column's data type, and collections are
		/// wrapped, so Edm.String becomes #Collection(Edm.String). Columns with the reserved
		/// prefix, navigation columns, and entity-set columns under OnlyBindOnNavigations are left
		/// out.
		/// </summary>
		protected internal void AddPropertyFields(ColumnInfo column, string value, TableInfo table, string indent, StringDictionary<string, ColumnInfo> properties)
		{
			string dataType = column.GetExtraInfo("other:internaldatatype");
			bool flag = !StringHelper.IsNullOrEmpty(dataType);
			if ( !flag )
			{
				dataType = ODataRequestBuilder.GetDataTypeName(column.GetDataType());
			}
			string internalName = column.GetExtraInfo("other:internalcolumnname");
			bool isCollection = StringHelper.ToBool(column.GetExtraInfo("other:iscollection"), false);
			flag = !isCollection;
			if ( !flag )
			{
				dataType = "#Collection(" + dataType + ")";
			}
			string columnName = column.GetColumnName();
			flag = StringHelper.IsNullOrEmpty(internalName) || !internalName.StartsWith("EvdeFen.");
			if ( !flag )
			{
			}
			else
			{
				flag = !StringHelper.IsNullOrEmpty(internalName);
				if ( !flag )
				{
					// Without an internal name the column name is used, and then "id" under
					// UseIdUrl and "etag" under UseETags are left out of the payload.
					internalName = columnName;
					if ( internalName.ToLower().Equals("id") && this.UseIdUrl )
					{
						return;
					}
					if ( internalName.ToLower().Equals("etag") && this.UseETags )
					{
						return;
					}
				}
				flag = StringHelper.ToBool(column.GetExtraInfo("other:isnavigation"), false) || this.OnlyBindOnNavigations && !StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:navigationentityset"));
				if ( !flag )
				{
					this.RequestData.PutValue("propertyname#", internalName);
					this.RequestData.PutValue("propertyvalue#", value);
					this.RequestData.PutValue("propertytype#", dataType);
				}
			}
		}
		
		/// <summary>
		/// Maps response names (lower-cased) to lower-cased column names for WriteResponseMetadata.
		/// With ETags on, the three etag forms map to "etag" first. Columns with an empty or
		/// reserved internal name, and navigation columns, are skipped. Dots and slashes in the
		/// internal name become underscores, so "Address/City" maps to the lower-cased column name.
		/// No alias is added when the result equals the column name ignoring case.
		/// </summary>
		public virtual StringDictionary<string, string> MapColumnAliases(ColumnInfo[] columns, bool skipEtag)
		{
			StringDictionary<string, string> aliases = new StringDictionary<string, string>();
			bool flag = !this.UseETags;
			if ( !flag )
			{
				aliases.O("_@etag", "etag");
				aliases.O("entry:entry_etag", "etag");
				aliases.O("odata.etag", "etag");
			}
			ColumnInfo[] list = columns;
			for ( int index = 0;  (index < list.Length); index++ ) {
				ColumnInfo column = list[index];
				string name = column.GetExtraInfo("other:internalcolumnname");
				flag = StringHelper.IsNullOrEmpty(name) || name.IndexOf("EvdeFen.") == 0 || StringHelper.ToBool(column.GetExtraInfo("other:isnavigation"), false);
				if ( !flag )
				{
					name = name.Replace(".", "_");
					name = name.Replace("/", "_");
					flag = StringHelper.EqualsIgnoreCase(name, column.GetColumnName());
					if ( !flag )
					{
						name = name.ToLower();
						// Unless skipEtag is set, with ETags on, a name that is "etag" or "etag"
						// followed by text passing StringHelper.WO is not aliased.
						flag = skipEtag || !this.UseETags || name.IndexOf("etag") != 0 || name.Length != 4 && !StringHelper.WO(TextHelper.Substring(name, 4));
						if ( !flag )
						{
							continue;
						}
						aliases.O(name.ToLower(), column.GetColumnName().ToLower());
					}
				}
			}
			return aliases;
		}
		
		/// <summary>
		/// Returns true only when the column's "other:parententityset" extra info is non-empty.
		/// </summary>
		public static bool IsRootEntity(ColumnInfo column)
		{
			bool result;
			bool flag = StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:parententityset"));
			if ( !flag )
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		
		/// <summary>
		/// Internal column name when present, otherwise the column name; a null column gives "".
		/// </summary>
		public static string GetColumnSourceName(ColumnInfo column)
		{
			string name = "";
			bool flag = column == null;
			if ( !flag )
			{
				name = column.GetExtraInfo("other:internalcolumnname");
				flag = !StringHelper.IsNullOrEmpty(name);
				if ( !flag )
				{
					name = column.GetColumnName();
				}
			}
			return name;
		}
		
		/// <summary>
		/// Keeps at most the first 127 characters, so a 200-character text comes back as its first
		/// 127; shorter text is returned unchanged. A null text throws.
		/// </summary>
		protected internal static string TruncateToMaxLength(string text)
		{
			string result;
			bool flag = text.Length <= 127;
			if ( !flag )
			{
				result = TextHelper.Substring(text, 0, 127);
			}
			else
			{
				result = text;
			}
			return result;
		}
		
		/// <summary>
		/// When enabled is true it returns false at once. Otherwise each key column that has a
		/// parent entity set is added to keys. The first one with no value in the statement's
		/// criteria sets the result to true and stops the loop. Since that point is reached only
		/// with enabled false, a missing value throws instead whenever SupportsExpand is false, and
		/// SupportsExpand defaults to true.
		/// </summary>
		public static bool ValidateKeyColumns(ColumnInfo[] columns, IDataConnection connection, StringDictionary<string, ColumnMetadata> keys, SqlQueryStatement statement, bool enabled)
		{
			bool flag = !enabled;
			if ( !flag )
			{
				return false;
			}
			bool supportsExpand = StringHelper.ToBool(connection.GetConnectionProperty("SupportsExpand"), true);
			bool missing = false;
			ColumnInfo[] list = columns;
			for ( int index = 0;  (index < list.Length); index++ ) {
				ColumnInfo column = list[index];
				flag = StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:parententityset")) || !column.GetIsKey();
				ColumnMetadata key;
				if ( !flag )
				{
					key = new ColumnMetadata(column);
					key.IsKey = true;
					keys.O(key.Name, key);
					flag = !StringHelper.IsNullOrEmpty(ColumnProvider.te(statement.GetCriteria(), key.Name));
					if ( !flag )
					{
						flag = supportsExpand ? true : enabled;
						if ( !flag )
						{
							throw LocalizedMessages.CreateError("ODataQuery", "A value for {0} must be specified in the query.", new object[]{key.Name});
						}
						missing = true;
						break;
					}
				}
			}
			return missing;
		}
		
		/// <summary>
		/// Finds an entity by exact name, else by swapping the service-version prefix for the
		/// namespace prefix or the reverse. For example, with ServiceVersion "V2" and Namespace
		/// "NS", "V2.Order" is looked up as "NS.Order". Returns null when no form matches.
		/// </summary>
		protected internal static TableSchema ResolveEntityDefinition(MetadataCache cache, string name)
		{
			TableSchema found = null;
			bool flag = !cache.Entities.ContainsKey(name);
			TableSchema result;
			if ( !flag )
			{
				found = (TableSchema) cache.Entities.e(name);
			}
			else
			{
				flag = name.IndexOf(cache.ServiceVersion + ".") <= -1;
				if ( !flag )
				{
					string shortName = TextHelper.Substring(name, cache.ServiceVersion.Length + 1);
					flag = !cache.Entities.ContainsKey(cache.Namespace + "." + shortName);
					if ( !flag )
					{
						found = (TableSchema) cache.Entities.e(cache.Namespace + "." + shortName);
					}
				}
				else
				{
					flag = name.IndexOf(cache.Namespace + ".") <= -1;
					if ( !flag )
					{
						string shortName = TextHelper.Substring(name, cache.Namespace.Length + 1);
						flag = !cache.Entities.ContainsKey(cache.ServiceVersion + "." + shortName);
						if ( !flag )
						{
							found = (TableSchema) cache.Entities.e(cache.ServiceVersion + "." + shortName);
						}
					}
				}
			}
			result = found;
			return result;
		}
		
		/// <summary>
		/// Same exact-then-swapped-prefix lookup as ResolveEntityDefinition, run against
		/// cache.ComplexTypes.
		/// </summary>
		protected internal static TableDefinition ResolveAssociationDefinition(MetadataCache cache, string name)
		{
			TableDefinition found = null;
			bool flag = !cache.ComplexTypes.ContainsKey(name);
			TableDefinition result;
			if ( !flag )
			{
				found = (TableDefinition) cache.ComplexTypes.e(name);
			}
			else
			{
				flag = name.IndexOf(cache.ServiceVersion + ".") <= -1;
				if ( !flag )
				{
					string shortName = TextHelper.Substring(name, cache.ServiceVersion.Length + 1);
					flag = !cache.ComplexTypes.ContainsKey(cache.Namespace + "." + shortName);
					if ( !flag )
					{
						found = (TableDefinition) cache.ComplexTypes.e(cache.Namespace + "." + shortName);
					}
				}
				else
				{
					flag = name.IndexOf(cache.Namespace + ".") <= -1;
					if ( !flag )
					{
						string shortName = TextHelper.Substring(name, cache.Namespace.Length + 1);
						flag = !cache.ComplexTypes.ContainsKey(cache.ServiceVersion + "." + shortName);
						if ( !flag )
						{
							found = (TableDefinition) cache.ComplexTypes.e(cache.ServiceVersion + "." + shortName);
						}
					}
				}
			}
			result = found;
			return result;
		}
		
		/// <summary>
		/// Same exact-then-swapped-prefix lookup, run against cache.Associations.
		/// </summary>
		protected internal static ColumnInfo3 ResolveComplexDefinition(MetadataCache cache, string name)
		{
			ColumnInfo3 found = null;
			bool flag = !cache.Associations.ContainsKey(name);
			ColumnInfo3 result;
			if ( !flag )
			{
				found = (ColumnInfo3) cache.Associations.e(name);
			}
			else
			{
				flag = name.IndexOf(cache.ServiceVersion + ".") <= -1;
				if ( !flag )
				{
					string shortName = TextHelper.Substring(name, cache.ServiceVersion.Length + 1);
					flag = !cache.Associations.ContainsKey(cache.Namespace + "." + shortName);
					if ( !flag )
					{
						found = (ColumnInfo3) cache.Associations.e(cache.Namespace + "." + shortName);
					}
				}
				else
				{
					flag = name.IndexOf(cache.Namespace + ".") <= -1;
					if ( !flag )
					{
						string shortName = TextHelper.Substring(name, cache.Namespace.Length + 1);
						flag = !cache.Associations.ContainsKey(cache.ServiceVersion + "." + shortName);
						if ( !flag )
						{
							found = (ColumnInfo3) cache.Associations.e(cache.ServiceVersion + "." + shortName);
						}
					}
				}
			}
			result = found;
			return result;
		}
		
		/// <summary>
		/// Override point for a URL prefix; the base class adds none.
		/// </summary>
		protected internal virtual string GetUrlPrefix()
		{
			return "";
		}
		
		/// <summary>
		/// Stores session values from response header entries on the connection: the CSRF token,
		/// the cookie value of a header named "cookies", and the OData version. Each is stored only
		/// when not yet present. Headers are scanned only when entries exist and either a refresh
		/// finds no stored token or no version has been detected yet.
		/// </summary>
		protected internal static void ReadSessionHeaders(bool refresh, SharePointConnection2 connection, BuilderState response)
		{
			bool flag = (!refresh || !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_sapcsrftoken"))) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_DetectedODataVersion")) || !(response.GetIndex("odata:header_name") > 0);
			if ( !flag )
			{
				int count = response.GetIndex("odata:header_name");
				for ( int index = 0;  (index < count); index++ ) {
					string headerName = response.GetValueAt("odata:header_name", index);
					flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_sapcsrftoken")) || StringHelper.IsNullOrEmpty(headerName) || !StringHelper.EqualsIgnoreCase(headerName, "X-CSRF-Token");
					if ( !flag )
					{
						connection.SetConnectionProperty("_sapcsrftoken", response.GetValueAt("odata:header_value", index));
					}
					else
					{
						flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_sapcookie")) || StringHelper.IsNullOrEmpty(headerName) || !StringHelper.EqualsIgnoreCase(headerName, "cookies");
						if ( !flag )
						{
							connection.SetConnectionProperty("_sapcookie", response.GetValueAt("odata:header_value", index));
						}
						else
						{
							string version;
							flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_DetectedODataVersion")) || StringHelper.IsNullOrEmpty(headerName) || !StringHelper.EqualsIgnoreCase(headerName, "OData-Version");
							if ( !flag )
							{
								version = response.GetValueAt("odata:header_value", index);
								flag = version.IndexOf(';') <= -1;
								if ( !flag )
								{
									// Header parameters after ';' are dropped, so "4.0;NetFx" is
									// stored as "4.0". The first of OData-Version or
									// DataServiceVersion found wins, because later ones see a
									// detected version already stored.
									version = TextHelper.Substring(version, 0, version.IndexOf(';'));
								}
								connection.SetConnectionProperty("_DetectedODataVersion", version);
							}
							else
							{
								flag = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_DetectedODataVersion")) || StringHelper.IsNullOrEmpty(headerName) || !StringHelper.EqualsIgnoreCase(headerName, "DataServiceVersion");
								if ( !flag )
								{
									version = response.GetValueAt("odata:header_value", index);
									flag = version.IndexOf(';') <= -1;
									if ( !flag )
									{
										version = TextHelper.Substring(version, 0, version.IndexOf(';'));
									}
									connection.SetConnectionProperty("_DetectedODataVersion", version);
								}
							}
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Makes sure RequestData carries the CSRF token and session cookie. The "EnsuringCSRF"
		/// context value marks a fetch in progress, so a nested call returns at once. A new fetch
		/// runs only when the stored token or cookie is empty. Any X-CSRF-Token header entry
		/// already in RequestData is set to null first, so the fetch goes out without the old
		/// token.
		/// </summary>
		protected internal virtual void EnsureCsrfToken()
		{
			bool flag = this.Context.GetContextProperty("EnsuringCSRF") == null;
			if ( !flag )
			{
				return ;
			}
			this.Context.SetContextValue("EnsuringCSRF", "true");
			flag = !StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("_sapcsrftoken")) && !StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("_sapcookie"));
			if ( !flag )
			{
				for ( int index = 0;  (index < this.RequestData.GetIndex("header:name")); index++ ) {
					flag = !this.RequestData.GetValueAt("header:name", index).Equals("X-CSRF-Token");
					if ( !flag )
					{
						this.RequestData.SetValueAt("header:name", (string) null, index);
						this.RequestData.SetValueAt("header:value", (string) null, index);
						break;
					}
				}
				this.Context.CallForItems((ConnectionCommandBase) new CsrfTokenOperation(), this.RequestData);
			}
			flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("_sapcsrftoken"));
			if ( !flag )
			{
				// The token header is added after every fetch or check, and the stored cookie is
				// passed with RequestData to ColumnProvider.m.
				this.RequestData.AddValue("header:name", "X-CSRF-Token");
				this.RequestData.AddValue("header:value", this.Connection.GetConnectionProperty("_sapcsrftoken"));
			}
			flag = StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("_sapcookie"));
			if ( !flag )
			{
				ColumnProvider.m(this.Connection.GetConnectionProperty("_sapcookie"), this.RequestData);
			}
			// The in-progress marker is cleared so a later retry can fetch again.
			this.Context.SetContextValue("EnsuringCSRF", null);
		}
		
		/// <summary>
		/// Runs the command with a callback. On a CompileException whose message contains "403
		/// Forbidden", with CSRF enabled, it clears the stored token so EnsureCsrfToken must fetch
		/// a new one, then retries once. A second failure, or any other error, propagates.
		/// </summary>
		protected internal void ExecuteUpdateWithRetry(ConnectionCommandBase command, ScriptSource handler)
		{
			try
			{
				this.Context.CallWithCallback(command, this.RequestData, handler);
			}
			catch ( CompileException ex )
			{
				bool flag = !this.UseCsrfToken || !StringHelper.GetMessage(ex).Contains("403 Forbidden");
				if ( !flag )
				{
					this.Connection.SetConnectionProperty("_sapcsrftoken", "");
					this.EnsureCsrfToken();
					this.Context.CallWithCallback(command, this.RequestData, handler);
				}
				else
				{
					throw ex;
				}
			}
		}
		
		/// <summary>
		/// Same single retry as ExecuteUpdateWithRetry, for commands that return rows.
		/// </summary>
		protected internal BuilderState[] ExecuteQueryWithRetry(ConnectionCommandBase command)
		{
			try
			{
				return this.Context.CallForItems(command, this.RequestData);
			}
			catch ( CompileException ex )
			{
				bool flag = !this.UseCsrfToken || !StringHelper.GetMessage(ex).Contains("403 Forbidden");
				if ( !flag )
				{
					this.Connection.SetConnectionProperty("_sapcsrftoken", "");
					this.EnsureCsrfToken();
					return this.Context.CallForItems(command, this.RequestData);
				}
				else
				{
					throw ex;
				}
			}
		}
		
		/// <summary>
		/// Uses the table's "other:TableHref" when set, as is if it is an absolute http or https
		/// URL and appended to baseUrl otherwise. Without a href the result is baseUrl plus
		/// tableName, so baseUrl should end with a slash, as Initialize makes ServiceUrl do.
		/// </summary>
		protected internal static string BuildTableUrl(string baseUrl, string tableName, CommandArguments args, bool strict)
		{
			string url = baseUrl + tableName;
			TableInfo table = ColumnProvider.Y(args, tableName, strict);
			bool flag = StringHelper.IsNullOrEmpty(table.GetExtraInfo("other:TableHref"));
			string result;
			if ( !flag )
			{
				url = table.GetExtraInfo("other:TableHref");
				flag = url.ToLower().StartsWith("http://") || url.ToLower().StartsWith("https://");
				if ( !flag )
				{
					url = baseUrl + url;
				}
			}
			result = url;
			return result;
		}
		
		/// <summary>
		/// Override point for transforming the etag before it is sent; the base class returns it
		/// unchanged.
		/// </summary>
		protected internal virtual string EncodeEtag(string etag)
		{
			return etag;
		}
		/// <summary>
		/// Default formats are used until the connection's format properties override them in
		/// Initialize.
		/// </summary>
		private string dateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
		
		protected internal CommandArguments Context = null;
		
		/// <summary>
		/// The single request item that Initialize creates and every builder step writes into; it
		/// is what the execute methods send.
		/// </summary>
		protected internal BuilderState RequestData = null;
		
		protected internal string ServiceUrl = "";
		
		protected internal bool UseBatch = false;
		
		/// <summary>
		/// When set, entities are identified by the server-supplied id URL instead of key
		/// predicates, and id columns are not sent as properties.
		/// </summary>
		protected internal bool UseIdUrl = false;
		
		/// <summary>
		/// When set, etags are sent on requests, the etag column is not sent as a property, and
		/// response etag forms are mapped to "etag".
		/// </summary>
		protected internal bool UseETags = true;
		
		protected internal bool ExcludeType = false;
		
		protected internal SharePointConnection2 Connection = null;
		
		/// <summary>
		/// Takes precedence over every connection property in GetODataVersion when non-empty.
		/// </summary>
		protected internal string ODataVersionSetting = "";
		
		/// <summary>
		/// Explicit content type; must stay non-null because GetContentType calls Equals on it.
		/// </summary>
		protected internal string ContentType = "";
		
		protected internal string ConvertToTimezone = null;
		
		protected internal bool IncludeSelect = true;
		
		protected internal bool DisableCache = false;
		
		/// <summary>
		/// Also lets columns that only name a navigation property, without being navigation
		/// columns, carry navigation details and be grouped for binds.
		/// </summary>
		protected internal bool BindOnNavigations = false;
		
		/// <summary>
		/// Keeps columns that name a navigation entity set out of the property entries so they are
		/// sent only as links.
		/// </summary>
		protected internal bool OnlyBindOnNavigations = false;
		
		protected internal bool SortBinds = false;
		
		/// <summary>
		/// When false, navigation values are sent as inline entities or key rows rather than as
		/// references.
		/// </summary>
		protected internal bool SupportsBinds = true;
		
		protected internal bool UseCsrfToken = false;
		
		/// <summary>
		/// Scratch buffers reused by GetColumnValueString for binary values.
		/// </summary>
		private CamlStringBuilder blobText = new CamlStringBuilder();
		
		private byte[] readBuffer = new byte[1024];
		
		private string dateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";
		
		private string dateFormat = "yyyy-MM-dd";
		
		/// <summary>
		/// One navigation property's bind target: the entity set, the property name, whether it is
		/// a collection, and the columns whose values are combined into a single reference.
		/// </summary>
		private sealed class NavigationGroup
		{
			
			public string EntitySet = "";
			
			public string NavProperty = "";
			
			public bool IsCollection = false;
			
			public ValueList<ColumnMetadata> Items = new ValueList<ColumnMetadata>();
			
			public NavigationGroup(string entitySet, string navProperty, bool isCollection)
			{
				this.EntitySet = entitySet;
				this.NavProperty = navProperty;
				this.IsCollection = isCollection;
			}
		}
	}
}

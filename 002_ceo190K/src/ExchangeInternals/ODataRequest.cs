using System;
using System.Collections.Generic;
using System.Globalization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The request builder of the OData layer, its instance side: Initialize takes the operation's Context,
	/// Input (with the error paths of a response), Connection and its settings (ServiceUrl,
	/// UseIdUrl, UseETags, IncludeSelect, UseCsrfToken, ServerTimeZone, the
	/// date formats, the OData version ODataVersionNumber); it builds key predicates (l) and publishes each
	/// row a response gave (i) under the names of the table's columns (o).
	/// </summary>
	internal partial class ODataRequestBuilder {
		protected internal OperationContext Context = null;
		protected internal OperationItem Input = null;
		protected internal ExchangeDataConnection Connection = null;
		protected internal string ServiceUrl = "";
		protected internal bool UseIdUrl = false;
		protected internal bool UseETags = true;
		protected internal bool IncludeSelect = true;
		protected internal bool UseCsrfToken = false;
		protected internal string ServerTimeZone = null;
		/// <summary>Whether the query translator sends the whole criteria of a navigation (ODataQueryTranslator.SetSendWholeNavigationCriteria).</summary>
		protected internal bool SendWholeNavigationCriteria = false;
		/// <summary>Whether a LIMIT cut the page, so more rows may follow.</summary>
		protected internal bool PageCut = false;
		/// <summary>The OData version an operation sets for itself (before the connection's).</summary>
		protected internal string OperationODataVersion = "";
		private string dateFormat = "yyyy-MM-dd";
		private string dateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";
		private string dateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";

		protected internal void Initialize(OperationContext context) {
			Context = context;
			Input = new OperationItem();
			AL.CopyAttributes(context.Input(), Input, false);
			AL.SetErrorPaths(Input, ODataErrorPaths.r, ODataErrorPaths.g);
			Connection = (ExchangeDataConnection)context.GetObject("connection");
			if (!AL.IsNullOrEmpty(Connection.GetConnectionProperty("DateTimeFormat"))) dateTimeFormat = Connection.GetConnectionProperty("DateTimeFormat");
			if (!AL.IsNullOrEmpty(Connection.GetConnectionProperty("DateFormat"))) dateFormat = Connection.GetConnectionProperty("DateFormat");
			if (!AL.IsNullOrEmpty(Connection.GetConnectionProperty("DateTimeOffsetFormat"))) dateTimeOffsetFormat = Connection.GetConnectionProperty("DateTimeOffsetFormat");
			if (!AL.IsNullOrEmpty(Connection.GetConnectionProperty("ServerTimeZone"))) {
				ServerTimeZone = Connection.GetConnectionProperty("ServerTimeZone");
				Input.SetAttribute("convertToTimezone", ServerTimeZone);
			}
			Input.SetAttribute("datetimeoffsetformat", dateTimeOffsetFormat);
			Input.SetAttribute("datetimeformat", dateTimeFormat);
			Input.SetAttribute("dateformat", dateFormat);
			if (AL.IsNullOrEmpty(ServiceUrl)) {
				ServiceUrl = Connection.GetConnectionProperty("Url") ?? "";
				if (ServiceUrl.Length > 0 && !ServiceUrl.EndsWith("/")) {
					ServiceUrl += "/";
				}
			}
			UseIdUrl = Connection.BoolProperty("useidurl", UseIdUrl);
			UseETags = Connection.BoolProperty("useetags", UseETags);
			IncludeSelect = !Connection.BoolProperty("ExcludeSelect", false);
			UseCsrfToken = Connection.BoolProperty("UseCSRFToken", UseCsrfToken);
		}

		protected internal string DateFormat() { return dateFormat; }
		protected internal string DateTimeFormat() { return dateTimeFormat; }
		protected internal string DateTimeOffsetFormat() { return dateTimeOffsetFormat; }

		/// <summary>The OData version: the connection's ODataVersion (unless AUTO), else the one detected, else what the service's metadata said, else 3.0.</summary>
		protected internal string GetODataVersion() {
			if (!AL.IsNullOrEmpty(OperationODataVersion)) return OperationODataVersion;
			string version = Connection.GetConnectionProperty("ODataVersion");
			if (!AL.IsNullOrEmpty(version) && !version.ToUpper().Equals("AUTO")) return version;
			version = Connection.GetConnectionProperty("_DetectedODataVersion");
			if (!AL.IsNullOrEmpty(version)) return version;
			string source = AL.DefaultIfEmpty(Connection.GetConnectionProperty("HTTPTestFile"), Connection.GetConnectionProperty("Url"));
			version = ODataMetadataParser.GetODataVersion(source);
			return AL.IsNullOrEmpty(version) || version == "-1.0" ? "3.0" : version;
		}

		protected internal double ODataVersionNumber() {
			return AL.ParseDouble(GetODataVersion(), 3, CultureInfo.InvariantCulture);
		}

		protected internal void SetODataVersion(OperationItem state) {
			state.SetAttribute("odataversion", GetODataVersion());
		}

		/// <summary>The format of the table (other:ContentType), when it names one.</summary>
		protected internal void SetFormat(OperationItem state, TableInfo table) {
			string format = AL.DefaultIfEmpty(Connection.GetConnectionProperty("Format"), table == null ? "" : table.GetExtraInfo("other:ContentType"));
			if (!AL.IsNullOrEmpty(format)) {
				state.SetAttribute("format", format);
			}
		}

		/// <summary>
		/// The key predicate of an entity: with id URLs the row's id; else href(key) or
		/// href(name=key,...) of the key columns, their values from the row or the value given.
		/// </summary>
		protected internal virtual string l(TypedHashtable<string, ODataColumn> columns, TableInfo table, double version, bool ignoreId, OperationItem row, string value) {
			TextBuilder builder = new TextBuilder();
			string href = table.GetExtraInfo("other:TableHref");
			if (UseIdUrl && !ignoreId && row != null) {
				return row.GetAttribute("id");
			}
			List<string[]> keys = new List<string[]>();
			if (columns != null) {
				foreach (object key in columns.Keys) {
					ODataColumn column = columns.Get((string)key);
					if (!column.IsKey) continue;
					string name = AL.DefaultIfEmpty(column.f, column.A);
					string literal = row == null ? value : AL.DefaultIfEmpty(row.GetAttribute(column.f), row.GetAttribute(column.A));
					keys.Add(new string[] { name, AL.DefaultIfEmpty(column.h, Q(column.dgd)), literal });
				}
			} else if (row != null) {
				foreach (ColumnInfo column in QueryHelpers.GetColumns(Context, table.GetCatalogName(), table.GetSchemaName(), table.GetTableName())) {
					if (!AL.ParseBool(column.GetExtraInfo("other:internalkey"), false)) continue;
					string name = AL.DefaultIfEmpty(column.GetExtraInfo("other:internalcolumnname"), column.GetColumnName());
					keys.Add(new string[] { name, AL.DefaultIfEmpty(column.GetExtraInfo("other:internaldatatype"), j(column.GetDataType())), row.GetAttribute(name) });
				}
			}
			foreach (string[] key in keys) {
				if (key[0].StartsWith("EvdeFen.") || AL.IsNullOrEmpty(key[2])) continue;
				string literal = ODataLiterals.H(key[1], key[2], version, "", false, dateFormat, dateTimeFormat, dateTimeOffsetFormat, ServerTimeZone, true);
				builder.Append(builder.Length() == 0 ? href + "(" : ",");
				builder.Append(keys.Count > 1 ? AL.EscapeUrl(key[0]) + "=" + literal : literal);
			}
			if (builder.Length() > 0) {
				builder.Append(")");
			}
			return builder.ToString();
		}

		/// <summary>
		/// Publishes a row the response gave: its values with the names of the table's columns
		/// (aliases; on the last row, as the rows share their column places), the server's dates in
		/// the time zone, the reflected values, and "count|next link" as rows@next when more rows follow.
		/// </summary>
		protected internal virtual void i(OperationItem row, bool remap, TypedHashtable<string, string> aliases, string rootName, string nextLink, int count, bool hasMore, int maxRows, TypedHashtable<string, string> extras, SimpleList<string> dateTimeColumns) {
			OperationItem output = Context.Output();
			if (row.IsPositional()) {
				output.SetPositional(true);
				output.SetPlaces((OrderedNameMap)row.Places());
				output.SetRow((ObjectList)row.Row());
			} else {
				foreach (string name in row.Names()) {
					output.ReplaceAttribute(name, row.GetAttribute(name));
				}
			}
			OrderedNameMap places = (OrderedNameMap)output.Places();
			if (remap && places != null) {
				foreach (object entry in aliases.Keys) {
					string key = (string)entry;
					string alias = aliases.Get(key);
					if (places.ContainsKey(alias)) continue;
					foreach (string prefix in new string[] { "content_properties_", "properties_", "d_results_", "value_", "" }) {
						if (places.ContainsKey(prefix + key)) {
							places.Put(alias, places.Get(prefix + key));
							break;
						}
					}
				}
				string root = AL.IsNullOrEmpty(rootName) ? null : rootName.ToLower();
				foreach (string name in places.Keys()) {
					string[] prefixes = root != null
						? new string[] { root + "_results_", root + "_", "link_inline_feed_entry_content_properties_", "link_inline_entry_content_properties_", "link_inline_feed_entry_properties_", "link_inline_entry_properties_" }
						: new string[] { "d_results_", "d_", "content_properties_", "properties_" };
					foreach (string prefix in prefixes) {
						if (name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) && !places.ContainsKey(name.Substring(prefix.Length))) {
							places.Put(name.Substring(prefix.Length), places.Get(name));
							break;
						}
					}
				}
			}
			foreach (string name in dateTimeColumns) {
				string text = output.GetAttribute(name);
				if (!AL.IsNullOrEmpty(text) && places != null && places.ContainsKey(name)) {
					DateTime date = DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
					TimeZoneInfo zone = TimeZoneInfo.FindSystemTimeZoneById(ServerTimeZone);
					((ObjectList)output.Row())[Convert.ToInt32(places.Get(name))] = TimeZoneInfo.ConvertTimeFromUtc(date, zone).ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture);
				}
			}
			if (!(count >= maxRows && maxRows > 0)) {
				foreach (object key in extras.Keys) {
					Context.SetOutput((string)key, extras.Get((string)key));
				}
				if (!AL.IsNullOrEmpty(nextLink) && hasMore) {
					Context.SetOutput("rows@next", count + "|" + nextLink);
				}
			}
			Context.Publish();
		}

		/// <summary>The names a response gives the table's columns (their internal names, '.' and '/' as '_', lower case), with the column each stands for; the ETag as etag.</summary>
		public virtual TypedHashtable<string, string> o(ColumnInfo[] columns, bool skipEtag) {
			TypedHashtable<string, string> aliases = new TypedHashtable<string, string>();
			if (UseETags) {
				aliases.Put("_@etag", "etag");
				aliases.Put("entry:entry_etag", "etag");
				aliases.Put("odata.etag", "etag");
			}
			foreach (ColumnInfo column in columns) {
				string name = column.GetExtraInfo("other:internalcolumnname");
				if (AL.IsNullOrEmpty(name) || name.IndexOf("EvdeFen.") == 0 || AL.ParseBool(column.GetExtraInfo("other:isnavigation"), false)) continue;
				name = name.Replace(".", "_").Replace("/", "_");
				if (StringHelpers.EqualsIgnoreCase(name, column.GetColumnName())) continue;
				name = name.ToLower();
				if (!skipEtag && UseETags && name.IndexOf("etag") == 0) continue;
				aliases.Put(name, column.GetColumnName().ToLower());
			}
			return aliases;
		}

		/// <summary>The SQL type name of a data type.</summary>
		public static string Q(int dataType) {
			return DataTypeNames.TypeName(dataType);
		}

		/// <summary>A name cut to 127 characters.</summary>
		public static string bL(string text) {
			return text.Length <= 127 ? text : StringHelpers.Substring(text, 0, 127);
		}

		/// <summary>The URL of a table: its href (relative to the service URL), else the service URL and its name.</summary>
		public static string A(string baseUrl, string tableName, OperationContext context, bool strict) {
			string url = baseUrl + tableName;
			TableInfo table = QueryHelpers.FindTable(context, tableName, strict);
			string href = table == null ? null : table.GetExtraInfo("other:TableHref");
			if (!AL.IsNullOrEmpty(href)) {
				url = href.ToLower().StartsWith("http://") || href.ToLower().StartsWith("https://") ? href : baseUrl + href;
			}
			return url;
		}

		/// <summary>
		/// Whether a navigation query lacks the key of its parent (so the parent's set is read with
		/// $expand): each parent key column goes into keys; without SupportsExpand a missing key is an error.
		/// </summary>
		public static bool N(ColumnInfo[] columns, IDataConnection connection, TypedHashtable<string, ODataColumn> keys, SqlQueryStatement statement, bool enabled) {
			if (!enabled) {
				return false;
			}
			bool supportsExpand = AL.ParseBool(connection.GetConnectionProperty("SupportsExpand"), true);
			foreach (ColumnInfo column in columns) {
				if (AL.IsNullOrEmpty(column.GetExtraInfo("other:parententityset")) || !column.GetIsKey()) continue;
				ODataColumn key = new ODataColumn(column);
				key.IsKey = true;
				keys.Put(key.Name, key);
				if (AL.IsNullOrEmpty(QueryHelpers.ColumnValue(statement.GetCriteria(), key.Name))) {
					if (!supportsExpand) {
						throw ODataResources.CreateError("ODataQuery", "A value for {0} must be specified in the query.", key.Name);
					}
					return true;
				}
			}
			return false;
		}

		/// <summary>The next page a response names in its headers (the request's header names and values, as name=value on the full URL).</summary>
		public static string L(OperationItem request, OperationItem response) {
			TextBuilder query = new TextBuilder();
			string url = "";
			for (int r = 1; r <= response.CountIndexed("responseheader:name"); r++) {
				string responseValue = response.GetAttribute("responseheader:value#" + r);
				for (int h = 1; h <= request.CountIndexed("odata:header_name"); h++) {
					if (!StringHelpers.EqualsIgnoreCase(responseValue, request.GetAttribute("odata:header_name#" + h))) continue;
					string headerValue = request.GetAttribute("odata:header_value#" + h);
					if (AL.IsNullOrEmpty(headerValue)) {
						query.SetLength(0);
						break;
					}
					query.Append(query.Length() > 0 ? "&" : "").Append(response.GetAttribute("responseheader:name#" + r)).Append("=").Append(AL.EscapeUrl(headerValue));
				}
			}
			if (query.Length() > 0) {
				url = request.GetAttribute("fullurl");
				string first = response.GetAttribute("responseheader:name#1");
				if (url.Contains(first)) url = StringHelpers.Substring(url, 0, url.IndexOf(first));
				if (!url.EndsWith("?") && !url.EndsWith("&")) url += url.Contains("?") ? "&" : "?";
				url += query.ToString();
			}
			return url;
		}

		/// <summary>Keeps what a response's headers give the connection: the CSRF token, the cookies, the OData version.</summary>
		public static void S(bool refresh, ExchangeDataConnection connection, OperationItem response) {
			if ((!refresh || !AL.IsNullOrEmpty(connection.GetConnectionProperty("_sapcsrftoken"))) && !AL.IsNullOrEmpty(connection.GetConnectionProperty("_DetectedODataVersion")) || response.CountIndexed("odata:header_name") == 0) {
				return;
			}
			for (int index = 1; index <= response.CountIndexed("odata:header_name"); index++) {
				string name = response.GetAttribute("odata:header_name#" + index);
				string value = response.GetAttribute("odata:header_value#" + index);
				if (AL.IsNullOrEmpty(connection.GetConnectionProperty("_sapcsrftoken")) && StringHelpers.EqualsIgnoreCase(name, "X-CSRF-Token")) {
					connection.SetConnectionProperty("_sapcsrftoken", value);
				} else if (AL.IsNullOrEmpty(connection.GetConnectionProperty("_sapcookie")) && StringHelpers.EqualsIgnoreCase(name, "cookies")) {
					connection.SetConnectionProperty("_sapcookie", value);
				} else if (AL.IsNullOrEmpty(connection.GetConnectionProperty("_DetectedODataVersion")) && (StringHelpers.EqualsIgnoreCase(name, "OData-Version") || StringHelpers.EqualsIgnoreCase(name, "DataServiceVersion"))) {
					connection.SetConnectionProperty("_DetectedODataVersion", value.IndexOf(';') > -1 ? StringHelpers.Substring(value, 0, value.IndexOf(';')) : value);
				}
			}
		}

		/// <summary>The entity type of a name in a schema (by namespace or alias).</summary>
		public static EdmEntityType Z(EdmSchema schema, string name) {
			if (schema.B.ContainsKey(name)) {
				return schema.B.Get(name);
			}
			if (!AL.IsNullOrEmpty(schema.C) && name.StartsWith(schema.C + ".")) {
				string shortName = StringHelpers.Substring(name, schema.C.Length + 1);
				return schema.B.Get(schema.I + "." + shortName);
			}
			if (!AL.IsNullOrEmpty(schema.I) && name.StartsWith(schema.I + ".")) {
				string shortName = StringHelpers.Substring(name, schema.I.Length + 1);
				return AL.IsNullOrEmpty(schema.C) ? null : schema.B.Get(schema.C + "." + shortName);
			}
			return null;
		}
	}
}

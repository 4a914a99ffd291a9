using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The layer that runs the provider's operations (ProviderConfig.CommandTypes) for the tables
	/// of the service: the tables of the schema scripts (Calendars, Colors, EventInstances) and one
	/// table a calendar (LISTTABLES); their columns (from the script, or LISTTABLECOLUMNS); SELECT,
	/// INSERT, UPDATE and DELETE on them; the connection test (TESTCONNECTION). Each operation gets
	/// the connection's settings (QueryHelper.ApplyConnectionSettings), the values of the
	/// statement's conditions and columns, and the statement, table and columns as objects. The
	/// system tables (sys_*) go on to the next layer.
	/// </summary>
	internal class EncodingProtocol : ProxyIDataAccess {
		private const string Operations = "MELMETRO.GOOGLECALENDARADOOPS.";
		private TableInfo[] calendars;

		public EncodingProtocol(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		private NativeConnection2 Native { get { return (NativeConnection2)connection; } }

		public override void TestConnection() { Run("TESTCONNECTION", NewInput(), null); }

		public override TableInfo[] GetTables(string catalog, string schema, string table) {
			List<TableInfo> result = new List<TableInfo>();
			foreach (TableInfo t in ListTables())
				if (string.IsNullOrEmpty(table) || ConnectionStringUtil.EqualsIgnoreCase(t.GetTableName(), table)) result.Add(t);
			result.AddRange(base.GetTables(catalog, schema, table));
			return result.ToArray();
		}

		private List<TableInfo> ListTables() {
			List<TableInfo> tables = new List<TableInfo>();
			ProviderSchema schema = ProviderSchema.Default();
			foreach (string name in schema.GetScripts()) {
				if (!name.EndsWith(".RSD") || name.StartsWith("SYS_")) continue;
				string script = schema.GetScript(name);
				Match info = Regex.Match(script, "<mirorel:info\\s+title=\"([^\"]*)\"\\s+description=\"([^\"]*)\"");
				tables.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), info.Groups[1].Value, "TABLE", null, info.Groups[2].Value, false, null));
			}
			if (calendars == null) {
				List<TableInfo> found = new List<TableInfo>();
				foreach (HttpHeaderSet row in Run("LISTTABLES", NewInput(), null)) {
					Dictionary<string, string> extra = new Dictionary<string, string>();
					extra["calendarid"] = row.getValue("calendarid");
					found.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), row.getValue("TableName"), "TABLE", null, "", false, extra));
				}
				calendars = found.ToArray();
			}
			tables.AddRange(calendars);
			return tables;
		}

		private TableInfo FindTable(string name) {
			foreach (TableInfo t in ListTables()) if (ConnectionStringUtil.EqualsIgnoreCase(t.GetTableName(), name)) return t;
			throw new KeywordException("ListTables", MessageFormatter.Format("A table could not be found that matches {0}.", name));
		}

		internal static bool IsSystemTable(string name) { return name != null && name.StartsWith("sys_", StringComparison.OrdinalIgnoreCase); }

		public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			if (table == null || IsSystemTable(table)) return base.GetColumns(catalog, schema, table);
			TableInfo info = FindTable(table);
			string script = ProviderSchema.Default().GetScript(info.GetTableName() + ".RSD");
			List<ColumnInfo> columns = new List<ColumnInfo>();
			if (script != null) {
				foreach (Match attr in Regex.Matches(script, "<attr\\s([^>]*?)/?>")) {
					HttpHeaderSet row = new HttpHeaderSet();
					foreach (Match a in Regex.Matches(attr.Groups[1].Value, "([\\w:]+)\\s*=\\s*\"([^\"]*)\"")) row.setValue(a.Groups[1].Value, a.Groups[2].Value);
					row.setValue("ColumnName", row.getValue("name"));
					row.setValue("DataTypeName", row.getValue("xs:type") ?? "string");
					row.setValue("IsKey", row.getValue("key"));
					row.setValue("IsReadOnly", row.getValue("readonly"));
					row.setValue("Description", row.getValue("desc"));
					if (row.getValue("other:internalcolumnname") != null) row.setValue("other:internalncolumname", row.getValue("other:internalcolumnname"));
					columns.Add(ColumnFilter.FromRow(row, info.GetTableName(), columns.Count));
				}
			} else {
				HttpHeaderSet input = NewInput();
				input.setValue("tablename", info.GetTableName());
				foreach (HttpHeaderSet row in Run("LISTTABLECOLUMNS", input, null))
					columns.Add(ColumnFilter.FromRow(row, info.GetTableName(), columns.Count));
			}
			return columns.ToArray();
		}

		/// <summary>
		/// The procedures of the schema scripts (*.MIROREL, but the system ones) and the registered
		/// CreateSchema procedure.
		/// </summary>
		public override SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
			List<SpInfo> result = new List<SpInfo>();
			ProviderSchema scripts = ProviderSchema.Default();
			foreach (string name in scripts.GetScripts()) {
				if (!name.EndsWith(".MIROREL") || name.StartsWith("SYS_")) continue;
				Match info = Regex.Match(scripts.GetScript(name), "<mirorel:info\\s+title=\"([^\"]*)\"\\s+description=\"([^\"]*)\"");
				result.Add(new SpInfo(connection.GetCatalogName(), connection.GetSchemaName(), info.Groups[1].Value, "PROCEDURE", info.Groups[2].Value, null));
			}
			result.Add(new SpInfo(connection.GetCatalogName(), connection.GetSchemaName(), "CreateSchema", "PROCEDURE", "Creates a schema file for the specified table.", null));
			result.RemoveAll(p => !string.IsNullOrEmpty(procedure) && !ConnectionStringUtil.EqualsIgnoreCase(p.GetProcedureName(), procedure));
			result.AddRange(base.GetProcedures(catalog, schema, procedure));
			return result.ToArray();
		}

		/// <summary>
		/// EXEC of a procedure: a script procedure sets the values its script sets (mirorel:set) and
		/// runs the operation its script calls (googlecalendarado&lt;Operation&gt;); CreateSchema runs its
		/// registered operation. The inputs are the connection's settings and the EXEC's named values;
		/// the rows the operation makes are the result.
		/// </summary>
		private IResultSet ExecuteProcedure(SqlParser parser, QueryParameterCollection parameters) {
			SqlExecStatement exec = parser.GetExec();
			string name = exec.GetSPName();
			// The procedures work without an access token: the OAuth ones get one, CreateSchema writes a file.
			HttpHeaderSet input = NewInput(false);
			if (exec.GetColumns() != null) {
				foreach (SqlColumn column in exec.GetColumns()) {
					SqlCriteria named = column.GetValueExpr() as SqlCriteria;
					if (named != null && named.GetLeft() is SqlGeneralColumn && named.GetRight() is SqlValueExpression)
						input.setValue(((SqlGeneralColumn)named.GetLeft()).GetColumnName(), ((SqlValueExpression)named.GetRight()).Evaluate().GetValueAsString(null));
					else if (!column.IsValueNull())
						input.setValue(column.GetColumnName(), column.EvaluateValue().GetValueAsString(""));
				}
			}
			if (parameters != null) foreach (QueryParameter p in parameters) input.setValue(p.GetName().TrimStart('@'), p.GetValueAsString());
			SimpleList<HttpHeaderSet> rows = RunProcedure(name, input);
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (HttpHeaderSet row in rows)
				foreach (string column in row.getNames())
					if (!columns.Exists(c => ConnectionStringUtil.EqualsIgnoreCase(c.GetColumnName(), column))) columns.Add(new ColumnInfo(column, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
			return new ResultSetWriter(rows, null, Native, new ColumnInfoCollection(columns.ToArray()));
		}

		/// <summary>Runs a procedure: its script's values and operation, or the operation of its name.</summary>
		private SimpleList<HttpHeaderSet> RunProcedure(string name, HttpHeaderSet input) {
			string operation = name.ToUpperInvariant();
			string script = ProviderSchema.Default().GetScript(name + ".MIROREL");
			if (script != null) {
				foreach (Match set in Regex.Matches(script, "<mirorel:set\\s+attr=\"([^\"]*)\"\\s+value=\"([^\"]*)\"")) input.setValue(set.Groups[1].Value, set.Groups[2].Value);
				operation = Regex.Match(script, "<mirorel:call\\s+op=\"googlecalendarado([^\"]*)\"").Groups[1].Value.ToUpperInvariant();
			}
			return Run(operation, input, null);
		}

		private static readonly Dictionary<string, string> memorySettings = new Dictionary<string, string>();

		/// <summary>
		/// InitiateOAuth REFRESH or GETANDREFRESH: when the connection has no access token, the
		/// refresh token (of the connection, or kept at OAuthSettingsLocation, a file or
		/// memory://name) is exchanged for one (RefreshOAuthAccessToken) and kept there too.
		/// Getting a first token with GETANDREFRESH needs the browser sign-in, which the provider
		/// does not start: GetOAuthAuthorizationURL and GetOAuthAccessToken do it by hand.
		/// </summary>
		private void EnsureAccessToken() {
			string mode = connection.GetConnectionProperty("initiateoauth");
			if (!(ConnectionStringUtil.EqualsIgnoreCase(mode, "REFRESH") || ConnectionStringUtil.EqualsIgnoreCase(mode, "GETANDREFRESH"))) return;
			if (!ConnectionStringUtil.IsNullOrEmpty(connection.GetConnectionProperty("oauthaccesstoken"))) return;
			string location = connection.GetConnectionProperty("oauthsettingslocation");
			string refresh = connection.GetConnectionProperty("oauthrefreshtoken");
			if (ConnectionStringUtil.IsNullOrEmpty(refresh)) refresh = ReadSetting(location, "oauthrefreshtoken");
			if (ConnectionStringUtil.IsNullOrEmpty(refresh))
				throw new KeywordException("OAuthException", "InitiateOAuth needs an OAuthRefreshToken; get one with GetOAuthAuthorizationURL and GetOAuthAccessToken.");
			HttpHeaderSet input = NewInput(false);
			input.setValue("OAuthRefreshToken", refresh);
			SimpleList<HttpHeaderSet> rows = RunProcedure("RefreshOAuthAccessToken", input);
			string token = rows.Count > 0 ? rows[0].getValue("OAuthAccessToken") : null;
			if (ConnectionStringUtil.IsNullOrEmpty(token)) throw new KeywordException("OAuthException", "The OAuth access token could not be refreshed.");
			string newRefresh = rows[0].getValue("OAuthRefreshToken");
			connection.SetConnectionProperty("oauthaccesstoken", token);
			WriteSettings(location, token, ConnectionStringUtil.IsNullOrEmpty(newRefresh) ? refresh : newRefresh);
		}

		private static string ReadSetting(string location, string name) {
			if (ConnectionStringUtil.IsNullOrEmpty(location)) return null;
			string text;
			if (location.StartsWith("memory://", StringComparison.OrdinalIgnoreCase)) {
				lock (memorySettings) if (!memorySettings.TryGetValue(location, out text)) return null;
			} else {
				string path = Environment.ExpandEnvironmentVariables(location);
				if (!System.IO.File.Exists(path)) return null;
				text = System.IO.File.ReadAllText(path);
			}
			ConnectionStringParser parser = new ConnectionStringParser(text);
			for (NameValueHint pair = parser.B(); pair != null; pair = parser.B()) if (ConnectionStringUtil.EqualsIgnoreCase(pair.Name, name)) return pair.Hint;
			return null;
		}

		private static void WriteSettings(string location, string accessToken, string refreshToken) {
			if (ConnectionStringUtil.IsNullOrEmpty(location)) return;
			ConnectionStringWriter writer = new ConnectionStringWriter();
			writer.a("oauthaccesstoken", accessToken);
			writer.a("oauthrefreshtoken", refreshToken);
			if (location.StartsWith("memory://", StringComparison.OrdinalIgnoreCase)) {
				lock (memorySettings) memorySettings[location] = writer.Q();
				return;
			}
			string path = Environment.ExpandEnvironmentVariables(location);
			string folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path));
			if (!System.IO.Directory.Exists(folder)) System.IO.Directory.CreateDirectory(folder);
			System.IO.File.WriteAllText(path, writer.Q());
		}

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) {
			SqlParser parser = query.GetQuery();
			if (parser.GetExec() != null) return ExecuteProcedure(parser, parameters);
			SqlStatement statement = parser.GetStatement();
			string tableName = statement == null ? null : statement.GetTableName();
			if (tableName == null || IsSystemTable(tableName)) return base.ExecuteQuery(query, parameters, behavior);
			TableInfo table = FindTable(tableName);
			ColumnInfoCollection columns = new ColumnInfoCollection(GetColumns(null, null, table.GetTableName()));
			HttpHeaderSet input = NewInput();
			AddConditionValues(input, statement.GetCriteria());
			if (parser.GetSelect() == null) AddColumnValues(input, statement.GetColumns());
			ObjectDictionary objects = new ObjectDictionary();
			objects["query"] = parser;
			objects["table"] = table;
			objects["columns"] = columns;
			string operation, method;
			switch (parser.GetStatementType()) {
				case StatementType.SELECT: operation = "SELECT"; method = "GET"; break;
				case StatementType.INSERT: operation = "INSERT"; method = "POST"; break;
				case StatementType.UPDATE: operation = "UPDATE"; method = "MERGE"; break;
				case StatementType.DELETE: operation = "DELETE"; method = "DELETE"; break;
				default: throw new KeywordException("ExecutionException", MessageFormatter.Format("The statement is not supported: {0}", parser.GetOriginal()));
			}
			ApplyScriptSettings(input, ProviderSchema.Default().GetScript(table.GetTableName() + ".RSD"), method);
			SimpleList<HttpHeaderSet> rows = Run(operation, input, objects);
			if (operation == "SELECT") {
				// A page that has more after it ends with a row holding "rows@next" (rows so far|page
				// token); the SELECT runs again from there until a page ends without one.
				string next;
				while (rows.Count > 0 && !ConnectionStringUtil.IsNullOrEmpty(next = rows[rows.Count - 1].getValue("rows@next"))) {
					HttpHeaderSet page = input.copy();
					page.setValue("rows@next", next);
					SimpleList<HttpHeaderSet> more = Run(operation, page, objects);
					if (more.Count == 0 || next == more[more.Count - 1].getValue("rows@next")) { rows.AddRange(more); break; }
					rows.AddRange(more);
				}
				return new ResultSetWriter(rows, parser.GetSelect(), Native, columns);
			}
			int affected = 0;
			foreach (HttpHeaderSet row in rows) affected = Math.Max(affected, ConnectionStringUtil.WM(row.getValue("@affectedrows"), 0));
			Native.SetLastResult(new CacheTableWriter(statement.GetTable(), rows, query.GetBatchId(), parser));
			return new ResultSetWriter(new SimpleList<HttpHeaderSet>(), null, Native, columns, affected);
		}

		/// <summary>
		/// The values a table's script sets (mirorel:set) for the operation: those outside the
		/// method blocks and those in the block of the statement's method (GET, POST, MERGE, DELETE).
		/// </summary>
		private static void ApplyScriptSettings(HttpHeaderSet input, string script, string method) {
			if (script == null) return;
			string kept = Regex.Replace(script, "<mirorel:script method=\"(\\w+)\">(.*?)</mirorel:script>",
				m => m.Groups[1].Value == method ? m.Groups[2].Value : "", RegexOptions.Singleline);
			foreach (Match set in Regex.Matches(kept, "<mirorel:set\\s+attr=\"([^\"]*)\"\\s+value=\"([^\"]*)\""))
				input.setValue(set.Groups[1].Value, set.Groups[2].Value);
		}

		/// <summary>The connection's settings as an operation's input (after InitiateOAuth got a token).</summary>
		private HttpHeaderSet NewInput() { return NewInput(true); }

		private HttpHeaderSet NewInput(bool withAccessToken) {
			if (withAccessToken) EnsureAccessToken();
			HttpHeaderSet input = new HttpHeaderSet();
			foreach (string name in connection.ListConnectionPropertyNames()) input.setValue(name, connection.GetConnectionProperty(name));
			QueryHelper.ApplyConnectionSettings(input, connection);
			return input;
		}

		/// <summary>The values of "column = value" conditions joined by AND, under the column's name.</summary>
		private static void AddConditionValues(HttpHeaderSet input, SqlExpression criteria) {
			SqlCondition condition = criteria as SqlCondition;
			if (condition != null) {
				if (condition.GetLogicOp() == SqlLogicalOperator.And) {
					AddConditionValues(input, condition.GetLeft());
					AddConditionValues(input, condition.GetRight());
				}
				return;
			}
			SqlCriteria c = criteria as SqlCriteria;
			if (c == null || c.GetOperator() != ComparisonType.EQUAL) return;
			SqlGeneralColumn column = c.GetLeft() as SqlGeneralColumn;
			SqlValueExpression value = c.GetRight() as SqlValueExpression;
			if (column != null && value != null) input.setValue(column.GetColumnName(), value.Evaluate().GetValueAsString(null));
		}

		/// <summary>The values an INSERT or UPDATE sets, under the column's name.</summary>
		private static void AddColumnValues(HttpHeaderSet input, SqlCollection<SqlColumn> columns) {
			if (columns == null) return;
			foreach (SqlColumn column in columns) {
				if (column.IsValueNull()) continue;
				input.setValue(column.GetColumnName(), column.EvaluateValue().GetValueAsString(""));
			}
		}

		/// <summary>Runs a registered operation and returns the rows it made.</summary>
		private SimpleList<HttpHeaderSet> Run(string operation, HttpHeaderSet input, ObjectDictionary objects) {
			Type type = ProviderConfig.CommandTypes.getValue(Operations + operation);
			if (type == null) throw new KeywordException("ExecutionException", MessageFormatter.Format("The operation {0} is not registered.", operation));
			HttpClientHelper context = new HttpClientHelper(input);
			context.SetObject("connection", connection);
			if (objects != null) foreach (System.Collections.DictionaryEntry e in objects) context.SetObject((string)e.Key, e.Value);
			Native.RC(MessageFormatter.Format("Executing operation {0}.", operation), 2);
			((Document)Activator.CreateInstance(type)).Execute(context);
			return new SimpleList<HttpHeaderSet>(context.getRows());
		}
	}

	/// <summary>
	/// The layer of the enhanced-SQL chain (SupportEnhancedSQL): it writes each query the chain
	/// runs to the connection's log before it runs. A SELECT with a join, GROUP BY, HAVING,
	/// DISTINCT, an aggregate or a computed or aliased item, or with a WHERE on a calendar (whose
	/// request takes only its inputs), runs in memory (the engine's SqlMemoryQuery) over each
	/// table read below as SELECT * (one table with its WHERE).
	/// </summary>
	internal class ProtocolTracingStreamBuilder : ProxyIDataAccess, IEnhancedSqlAccess {
		public ProtocolTracingStreamBuilder(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) {
			((NativeConnection2)connection).RC(MessageFormatter.Format("Executing query: [{0}].", query.GetQuery().GetOriginal()), 2);
			SqlQueryStatement select = query.GetQuery().GetSelect();
			bool where = select is SqlSelectStatement && select.GetCriteria() != null && select.GetTableName() != null && !EncodingProtocol.IsSystemTable(select.GetTableName());
			if (SqlMemoryQuery.IsEnhanced(query) || where)
				return new SqlMemoryQuery(next, true, false).ExecuteQuery(query, parameters, behavior);
			return base.ExecuteQuery(query, parameters, behavior);
		}
	}

	/// <summary>The layer that lets one call at a time through a connection's chain.</summary>
	internal class ConcurrencyProtocol : ProxyIDataAccess {
		private readonly object sync = new object();
		public ConcurrencyProtocol(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) { lock (sync) return base.ExecuteQuery(query, parameters, behavior); }
		public override TableInfo[] GetTables(string catalog, string schema, string table) { lock (sync) return base.GetTables(catalog, schema, table); }
		public override ColumnInfo[] GetColumns(string catalog, string schema, string table) { lock (sync) return base.GetColumns(catalog, schema, table); }
		public override void TestConnection() { lock (sync) base.TestConnection(); }
	}

	/// <summary>
	/// DELETE: removes the row the Id names (of a calendar's events, or of the calendars) and
	/// hands on the count of rows removed.
	/// </summary>
	internal class GoogleCalendarDeletesReader : OperationBase, Document, IResultHandler {
		public string GetRootElement() { return ""; }

		public void Execute(HttpClientHelper context) {
			string id = context.getValue("id");
			if (ConnectionStringUtil.isNullOrEmpty(id)) throw ProviderErrors.CreateException("500", "The Id must be specified.");
			this.addSchema(context, StatementType.DELETE);
			qspRequestVariables.setValue("url", "https://www.googleapis.com/calendar/v3" + uriHelper.BuildQueryString() + "/" + ConnectionStringUtil.mr(id));
			qspRequestVariables.setValue("requesttype", "DELETE");
			qspRequestVariables.setValue("repeatElementXPath", "/json");
			oQueryResponseProtocol.executeDocument(new PagedRequestExecutor(), qspRequestVariables, this);
			oQueryResponseProtocol.getTableRow().setValue("@affectedrows", "1");
			oQueryResponseProtocol.next();
		}

		public void HandleRecord(HttpHeaderSet record) { }
	}

	/// <summary>
	/// The rows an operation made, read as a result: the statement's columns (all for *), each
	/// found in a row by its name or else its internal name (start_dateTime for StartDateTime), as
	/// the column's type; at most the connection's row limit. For INSERT, UPDATE and DELETE it
	/// only carries the number of rows affected.
	/// </summary>
	internal partial class ResultSetWriter : IResultSet, RowCountResultSet {
		private SimpleList<HttpHeaderSet> rows;
		private ColumnInfo[] metadata;
		private int rowLimit;
		private int rowsAffected;
		private int position = -1;

		public ResultSetWriter(SimpleList<HttpHeaderSet> rows, SqlQueryStatement select, NativeConnection2 connection, ColumnInfoCollection columns) : this(rows, select, connection, columns, -1) { }

		public ResultSetWriter(SimpleList<HttpHeaderSet> rows, SqlQueryStatement select, NativeConnection2 connection, ColumnInfoCollection columns, int rowsAffected) {
			this.rows = rows ?? new SimpleList<HttpHeaderSet>();
			this.rowsAffected = rowsAffected;
			this.rowLimit = connection == null ? -1 : connection.RowLimit;
			metadata = ChooseColumns(select, connection, columns);
		}

		private static ColumnInfo[] ChooseColumns(SqlQueryStatement select, NativeConnection2 connection, ColumnInfoCollection columns) {
			if (columns == null && select != null && connection != null) columns = new ColumnInfoCollection(connection.GetColumns(null, null, select.GetTableName()));
			List<ColumnInfo> chosen = new List<ColumnInfo>();
			bool all = select == null || select.GetColumns() == null || select.GetColumns().Size() == 0;
			if (!all) foreach (SqlColumn c in select.GetColumns()) if (c is SqlWildcardColumn) all = true;
			if (columns != null) {
				if (all) chosen.AddRange(columns.ToArray());
				else foreach (SqlColumn c in select.GetColumns()) chosen.Add(columns.ContainsName(c.GetColumnName()));
			}
			return chosen.ToArray();
		}

		public bool Next() {
			if (position + 1 >= rows.Count || (rowLimit >= 0 && position + 1 >= rowLimit)) { position = rows.Count; return false; }
			position++;
			return true;
		}

		public bool Previous() {
			if (position <= 0) { position = -1; return false; }
			position--;
			return true;
		}

		public bool Absolute(int row) {
			if (row < 0 || row >= rows.Count) return false;
			position = row;
			return true;
		}

		public void Close() { position = rows.Count; }
		public ColumnInfo[] GetMetadata() { return metadata; }
		public int GetColumnCount() { return metadata.Length; }
		public int GetRowsAffected() { return rowsAffected; }
		public long XP() { return rows.Count; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }

		public object GetValue(int colIndex) { return GetValue(colIndex, metadata[colIndex].GetDataType()); }

		public object GetValue(int colIndex, int dataType) {
			HttpHeaderSet row = rows[position];
			ColumnInfo column = metadata[colIndex];
			string text = row.getValue(column.GetColumnName());
			if (text == null) {
				string internalName = column.GetExtraInfo("other:internalncolumname");
				if (!string.IsNullOrEmpty(internalName) && internalName.IndexOf("[index]", StringComparison.Ordinal) < 0) text = row.getValue(internalName.Replace('/', '_'));
			}
			return Convert(text, dataType);
		}

		private static object Convert(string text, int dataType) {
			if (text == null) return null;
			switch (dataType) {
				case ColumnInfo.DATA_TYPE_BOOLEAN: return ConnectionStringUtil.ParseBool(text, false);
				case ColumnInfo.DATA_TYPE_INTEGER: { int i; return int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out i) ? (object)i : text; }
				case ColumnInfo.DATA_TYPE_BIGINT: { long l; return long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out l) ? (object)l : text; }
				case ColumnInfo.DATA_TYPE_DOUBLE: case ColumnInfo.DATA_TYPE_FLOAT: { double d; return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? (object)d : text; }
				case ColumnInfo.DATA_TYPE_DATE: case ColumnInfo.DATA_TYPE_TIMESTAMP: {
					DateTimeOffset t;
					if (!DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out t)) return text;
					return dataType == ColumnInfo.DATA_TYPE_DATE ? (object)t.Date : t.LocalDateTime;
				}
				default: return text;
			}
		}
	}
}

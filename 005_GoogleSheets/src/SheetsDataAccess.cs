using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using EvdeFen.Sql;
using RequestParameters = SharePointProvider.RequestParameters;

namespace GoogleSheets {
	internal static partial class ConnectionHelpers {
		/// <summary>The data-access chain of a connection: the key-filter layer over the connector's own access, the metadata tables at its bottom, the enhanced SQL layer at its head when the options ask for it.</summary>
		public static IDataAccess CreateDataAccess(IDataConnection connection, DataAccessOptions options, IDataAccess next) {
			IDataAccess chain = new FilteredDataAccess(connection, new SheetsDataAccess(connection, next ?? new MetadataDataAccess(connection)));
			return options == DataAccessOptions.EnhancedQuery ? new EnhancedDataAccess(connection, chain) : chain;
		}
	}

	/// <summary>
	/// The bottom of the data-access chain: it runs the operations registered in
	/// ConnectorConfiguration. The sheets of the spreadsheets are tables (LISTTABLES), their columns
	/// come from LISTCOLUMNS, and a statement on a sheet runs the operation of its kind (SELECT,
	/// INSERT, UPDATE, DELETE). The connector's own tables and procedures (SchemaRegistry) run
	/// their script: the part for the statement's method is read in order, mirorel:set puts an
	/// input, mirorel:call (or a mirorel:push naming an op) runs the operation named by op, whose rows are the result. The input of
	/// an operation holds the connection's settings, the statement's equality criteria and the
	/// procedure's parameters; the context shares the connection, the statement and a state store.
	/// </summary>
	internal class SheetsDataAccess : ProxyIDataAccess {
		private static readonly Regex Step = new Regex("<mirorel:(set|call|push)\\s([^>]*?)/?>", RegexOptions.Singleline);
		private static readonly Regex Pair = new Regex("([\\w:#.]+)\\s*=\\s*(?:\"([^\"]*)\"|'([^']*)')", RegexOptions.Singleline);
		private readonly ConnectionHandle connection;
		private readonly SchemaRegistry scripts = SchemaRegistry.ForGoogleSheets();
		private TableInfo[] tables;
		private readonly Dictionary<string, ColumnInfo[]> columns = new Dictionary<string, ColumnInfo[]>(StringComparer.OrdinalIgnoreCase);

		public SheetsDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) {
			this.connection = connection as ConnectionHandle;
		}

		public override DbOption GetDbOption() { return ConnectorConfiguration.optionBuilder.Build(); }

		public override void TestConnection() { Run("MELMETRO.GOOGLESHEETSADOOPS.TESTCONNECTION", Input(), null); }

		public override void Reset() {
			lock (this) { tables = null; columns.Clear(); }
		}

		public override TableInfo[] GetTables(string catalog, string schema, string table) {
			TableInfo[] all;
			lock (this) {
				if (tables == null) tables = ListTables();
				all = tables;
			}
			if (ErrorContext.fY(table)) return all;
			List<TableInfo> found = new List<TableInfo>();
			foreach (TableInfo info in all) if (string.Equals(info.GetTableName(), table, StringComparison.OrdinalIgnoreCase)) found.Add(info);
			return found.ToArray();
		}

		public override TableInfo[] GetViews(string catalog, string schema, string view) { return new TableInfo[0]; }

		private TableInfo[] ListTables() {
			List<TableInfo> list = new List<TableInfo>();
			foreach (string name in scripts.GetSchemaNames()) {
				if (!name.EndsWith(".RSD")) continue;
				string script = scripts.GetSchema(name);
				string title = Info(script, "title") ?? name.Substring(0, name.Length - 4);
				list.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), title, title.StartsWith("sys_", StringComparison.OrdinalIgnoreCase) ? "SYSTEM TABLE" : "TABLE", null, Info(script, "description"), false, null));
			}
			foreach (Item row in Run("MELMETRO.GOOGLESHEETSADOOPS.LISTTABLES", Input(), null)) {
				string name = row.GetEntry("TableName");
				if (ErrorContext.fY(name)) continue;
				Hashtable extra = new Hashtable(StringComparer.OrdinalIgnoreCase);
				foreach (string key in row.GetNames()) if (key.IndexOf(':') > 0) extra[key] = row.GetEntry(key);
				list.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), name, "TABLE", null, row.GetEntry("Description"), false, extra));
			}
			return list.ToArray();
		}

		public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			if (ErrorContext.fY(table)) return new ColumnInfo[0];
			lock (this) {
				ColumnInfo[] found;
				if (columns.TryGetValue(table, out found)) return found;
			}
			ColumnInfo[] result;
			string script = scripts.GetSchema(table + ".RSD");
			if (IsMetadataTable(table, script)) {
				// The metadata tables (but sys_data, whose script runs) are the next layer's.
				return next.GetColumns(catalog, schema, table);
			} else if (script != null) {
				result = ScriptColumns(table, script, "data");
			} else {
				Item input = Input();
				input.AddEntry("table", table);
				input.AddEntry("TableName", table);
				List<ColumnInfo> list = new List<ColumnInfo>();
				foreach (Item row in Run("MELMETRO.GOOGLESHEETSADOOPS.LISTCOLUMNS", input, null)) {
					if (ErrorContext.fY(row.GetEntry("ColumnName"))) continue;
					RequestParameters extra = new RequestParameters();
					foreach (string key in row.GetNames()) if (key.IndexOf(':') > 0) extra.Add(key, row.GetEntry(key));
					list.Add(ColumnFactory.Create(connection.GetCatalogName(), connection.GetSchemaName(), table, row.GetEntry("ColumnName"), ErrorContext.YI(row.GetEntry("ColumnSize"), "-1"),
						ErrorContext.ToInt(row.GetEntry("Ordinal"), list.Count + 1) - 1, ErrorContext.YI(row.GetEntry("DataTypeName"), "string"), ErrorContext.ToBool(row.GetEntry("IsKey"), false), true, null,
						row.GetEntry("Description"), null, null, ErrorContext.ToBool(row.GetEntry("IsReadOnly"), false), extra, false));
				}
				result = list.ToArray();
			}
			lock (this) columns[table] = result;
			return result;
		}

		public override SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
			List<SpInfo> list = new List<SpInfo>();
			foreach (string name in scripts.GetSchemaNames()) {
				if (!name.EndsWith(".MIROREL")) continue;
				string script = scripts.GetSchema(name);
				string title = Info(script, "title") ?? name.Substring(0, name.Length - 8);
				if (!ErrorContext.fY(procedure) && !string.Equals(title, procedure, StringComparison.OrdinalIgnoreCase)) continue;
				list.Add(new SpInfo(connection.GetCatalogName(), connection.GetSchemaName(), title, "PROCEDURE", Info(script, "desc") ?? Info(script, "description"), null));
			}
			return list.ToArray();
		}

		public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
			string script = scripts.GetSchema(procedure + ".MIROREL");
			List<SpParameterInfo> list = new List<SpParameterInfo>();
			if (script == null) return list.ToArray();
			foreach (Item row in new MetadataReader(connection, null).R(script)) {
				if (!StringHelper.EqualsIgnoreCase(row.GetEntry("info:type"), "input")) continue;
				string type = ErrorContext.YI(row.GetEntry("info:datatype"), "string");
				list.Add(new SpParameterInfo(list.Count + 1, null, connection.GetCatalogName(), connection.GetSchemaName(), procedure, row.GetEntry("info:name"), 1,
					ColumnFactory.DataType(type), 2000, 0, true, ErrorContext.ToBool(row.GetEntry("info:required"), false), type, row.GetEntry("info:description"), null));
			}
			return list.ToArray();
		}

		public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior) {
			SqlParser query = sqlQuery.GetQuery();
			SqlApiHelpers.BindStatementParameters(query, parameters, null);
			Item input = Input();
			if (parameters != null)
				foreach (QueryParameter p in parameters)
					if (p.GetOriginalValue() != null) input.AddEntry(p.GetName().TrimStart('@'), Convert.ToString(p.GetOriginalValue(), CultureInfo.InvariantCulture));
			if (query.IsStoredProcedure()) {
				string name = query.GetExec().GetSPName();
				string script = scripts.GetSchema(name + ".MIROREL");
				if (script == null) throw new ApiException("", "The stored procedure [" + name + "] does not exist.");
				// The arguments written in the EXEC statement ([@]name = value) are inputs too.
				foreach (SqlColumn argument in query.GetExec().GetColumns())
					if (argument.GetValueExpr() != null) input.AddEntry(argument.GetColumnName().TrimStart('@'), argument.GetValueExpr().Evaluate().GetValueAsString(null));
				// An input the procedure declares with a default and is not given takes its default.
				foreach (Item declared in new MetadataReader(connection, null).R(Info(script, null) ?? script))
					if (StringHelper.EqualsIgnoreCase(declared.GetEntry("info:type"), "input") && !ErrorContext.fY(declared.GetEntry("info:name"))) Default(input, declared.GetEntry("info:name"), declared.GetEntry("default"));
				return new RowResultSet(ScriptColumns(name, script, "output"), RunScript(script, null, input, query));
			}
			string table = query.GetStatement().GetTableName();
			string tableScript = scripts.GetSchema(table + ".RSD");
			if (IsMetadataTable(table, tableScript))
				return next.ExecuteQuery(sqlQuery, parameters, behavior);
			long kept = tableScript == null ? Keep(ref query, sqlQuery, parameters, behavior) : -1;
			if (kept == 0) return new RowCountResultSet(0);
			Criteria(query.GetStatement().GetCriteria(), input);
			List<Item> rows;
			if (tableScript != null) {
				rows = RunScript(tableScript, MethodOf(query.GetStatementType()), input, query);
			} else {
				if (ExecutionModes.A(behavior) && query.GetStatementType() == StatementType.SELECT)
					return new RowResultSet(GetColumns(null, null, table), new List<Item>());
				// The values request reads the sheet whole (LIMIT and OFFSET only with ShowEmptyRows):
				// the rest of a SELECT is the enhanced SQL layer's, which SupportEnhancedSQL=false leaves out.
				SqlQueryStatement select = query.GetSelect();
				if (select != null && !connection.xx("SupportEnhancedSQL", true) && (select.GetCriteria() != null || (select.GetOrderBy() != null && select.GetOrderBy().Size() > 0)
					|| !select.IsAsteriskQuery() || ((select.GetLimit() >= 0 || select.GetOffset() > 0) && !connection.xx("ShowEmptyRows", false))))
					throw new ApiException("", "A SELECT on a sheet with a WHERE, ORDER BY, LIMIT, OFFSET or column list needs SupportEnhancedSQL=true.");
				input.AddEntry("TableName", table);
				rows = RunStatement(query, input);
			}
			if (query.GetStatementType() != StatementType.SELECT) {
				connection.SetLastBatch(new BatchInfo(query.GetStatement().GetTable(), rows, null, query));
				long affected = 0;
				foreach (Item row in rows) if (row.GetEntry("@affectedrows") != null) affected += ErrorContext.ToInt(row.GetEntry("@affectedrows"), 0);
				return new RowCountResultSet(kept > 0 ? kept : affected);
			}
			return new RowResultSet(GetColumns(null, null, table), rows);
		}

		/// <summary>
		/// An UPDATE or DELETE on a sheet whose WHERE is not Id = value, or that has none: the rows a SELECT with its
		/// WHERE gives (evaluated in memory, as the enhanced SQL layer evaluates a SELECT's) are kept
		/// as the table's #Temp sibling, one row an Id with the SET values, and the statement becomes
		/// its sub-SELECT form (SELECT Id FROM [table#Temp], no WHERE), whose operation writes or
		/// deletes those rows. The count of rows kept; -1 when the statement stays as it is.
		/// </summary>
		private long Keep(ref SqlParser query, SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior) {
			SqlStatement statement = query.GetStatement();
			if ((query.GetStatementType() != StatementType.UPDATE && query.GetStatementType() != StatementType.DELETE) || SqlApiHelpers.HasSelectSource(statement))
				return -1;
			Item byId = new Item();
			if (statement.GetCriteria() is SqlCriteria) Criteria(statement.GetCriteria(), byId);
			foreach (string key in byId.GetNames()) if (ErrorContext.EqualsIC(key, "Id")) return -1;
			SqlSelectStatement select = new SqlSelectStatement();
			select.SetTable((SqlTable)statement.GetTable().Clone());
			select.GetColumns().Add(new SqlWildcardColumn());
			select.SetCriteria(statement.GetCriteria() == null ? null : (SqlConditionNode)statement.GetCriteria().Clone());
			IResultSet result = new SqlMemoryQuery(this, true, false).ExecuteQuery(new SQLQuery(new SqlParser(select), sqlQuery.GetCommandType(), sqlQuery.GetQueryId(), sqlQuery.GetBatchId()), parameters, behavior);
			int id = Array.FindIndex(result.GetMetadata(), c => ErrorContext.EqualsIC(c.GetColumnName(), "Id"));
			string name = statement.GetTableName() + "#Temp";
			ResultInfoReader tables = connection.v();
			tables.X(name);
			tables.j(result.GetMetadata());
			long count = 0;
			for (; result.Next(); count++)
				tables.R(name, ConnectionHelpers.BuildRowParams(query, "id", Convert.ToString(result.GetValue(id), CultureInfo.InvariantCulture))[0]);
			result.Close();
			SqlSelectStatement source = new SqlSelectStatement();
			source.SetTable(new SqlTable(statement.GetTable().GetCatalog(), statement.GetTable().GetSchema(), name));
			source.GetColumns().Add(new SqlGeneralColumn("Id"));
			query = (SqlParser)query.Clone();
			query.GetStatement().SetCriteria(null);
			if (query.GetUpdate() != null) query.GetUpdate().SetSelect(source);
			else query.GetDelete().SetSelect(source);
			return count;
		}

		/// <summary>A statement on a sheet: its operation runs until it gives no more rows (a SELECT reads page after page from the iterator it keeps).</summary>
		private List<Item> RunStatement(SqlParser query, Item input) {
			string name;
			switch (query.GetStatementType()) {
				case StatementType.INSERT: name = "INSERT"; break;
				case StatementType.UPDATE: name = "UPDATE"; break;
				case StatementType.DELETE: name = "DELETE"; break;
				default: name = "SELECT"; break;
			}
			StateStore store = new StateStore();
			List<Item> rows = new List<Item>();
			while (true) {
				Item[] page = Run("MELMETRO.GOOGLESHEETSADOOPS." + name, Copy(input), query, store);
				rows.AddRange(page);
				if (name != "SELECT" || page.Length == 0 || store.Get("ITERATOR") == null) break;
			}
			return rows;
		}

		private List<Item> RunScript(string script, string method, Item input, SqlParser query) {
			// A mirorel:check block runs only when its attribute (an _input. one: the input) has a value.
			string part = Regex.Replace(Part(script, method), "<mirorel:check\\s+attr=\"(?:_input\\.)?([^\"]*)\"\\s*>(.*?)</mirorel:check>", m => ErrorContext.fY(input.GetEntry(m.Groups[1].Value)) ? "" : m.Groups[2].Value, RegexOptions.Singleline);
			List<Item> rows = new List<Item>();
			foreach (Match step in Step.Matches(part)) {
				Dictionary<string, string> a = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
				foreach (Match p in Pair.Matches(step.Groups[2].Value))
					a[p.Groups[1].Value] = p.Groups[2].Success ? p.Groups[2].Value : p.Groups[3].Value;
				string value;
				if (step.Groups[1].Value == "set" && a.TryGetValue("attr", out value)) {
					string name = value.StartsWith("_input.") ? value.Substring(7) : value;
					string setValue;
					a.TryGetValue("value", out setValue);
					if (!value.StartsWith("_input.") || ErrorContext.fY(input.GetEntry(name))) input.AddEntry(name, setValue ?? "");
				} else if (step.Groups[1].Value != "set" && a.TryGetValue("op", out value)) {
					rows.AddRange(Run(OperationKey(value), Copy(input), query));
				}
			}
			return rows;
		}

		/// <summary>"googlesheetsadoListSheets" is MELMETRO.GOOGLESHEETSADOOPS.LISTSHEETS, "coreCreateSchema" COREOPS.CREATESCHEMA.</summary>
		private static string OperationKey(string op) {
			if (op.StartsWith("googlesheetsado", StringComparison.OrdinalIgnoreCase))
				return "MELMETRO.GOOGLESHEETSADOOPS." + op.Substring("googlesheetsado".Length).ToUpperInvariant();
			if (op.StartsWith("core", StringComparison.OrdinalIgnoreCase))
				return "COREOPS." + op.Substring(4).ToUpperInvariant();
			return op.ToUpperInvariant();
		}

		private Item[] Run(string key, Item input, SqlParser query) { return Run(key, input, query, new StateStore()); }

		private Item[] Run(string key, Item input, SqlParser query, StateStore store) {
			Type type = null;
			if (ConnectorConfiguration.operations.ContainsKey(key)) type = ConnectorConfiguration.operations.m(key);
			else if (ConnectorConfiguration.fallbackOperations != null && ConnectorConfiguration.fallbackOperations.ContainsKey(key)) type = ConnectorConfiguration.fallbackOperations.m(key);
			if (type == null) throw new ApiException("", "The operation [" + key + "] does not exist.");
			RequestContext context = new RequestContext(input);
			context.SetObject("connection", connection);
			if (query != null) context.SetObject("query", query);
			context.SetObject("StateStore", store);
			((IApiMethod)Activator.CreateInstance(type)).Execute(context);
			return context.GetRows();
		}

		/// <summary>The input of an operation: the connection's settings, with the defaults the requests need.</summary>
		private Item Input() {
			Item input = new Item();
			foreach (string name in connection.ListConnectionPropertyNames()) input.AddEntry(name, connection.GetConnectionProperty(name));
			Default(input, "Header", "true");
			Default(input, "Orientation", "ROWS");
			Default(input, "ValueRenderOption", "FORMATTED_VALUE");
			Default(input, "ValueInputOption", "USER_ENTERED");
			Default(input, "DateTimeRenderOption", "FORMATTED_STRING");
			Default(input, "authtoken", connection.GetConnectionProperty("OAuthAccessToken"));
			// The Drive operations (DriveProviderBase) read the connection's proxy, firewall,
			// certificate, timeout and log settings under their own input names.
			foreach (string[] pair in DriveInputs) Default(input, pair[0], connection.GetConnectionProperty(pair[1]));
			Default(input, "proxy_auto", "false");
			return input;
		}

		private static readonly string[][] DriveInputs = {
			new string[] { "proxy_server", "ProxyServer" }, new string[] { "proxy_port", "ProxyPort" }, new string[] { "proxy_auto", "ProxyAutoDetect" },
			new string[] { "proxy_user", "ProxyUser" }, new string[] { "proxy_password", "ProxyPassword" }, new string[] { "proxy_authscheme", "ProxyAuthScheme" },
			new string[] { "proxy_ssltype", "ProxySSLType" }, new string[] { "firewall_server", "FirewallServer" }, new string[] { "firewall_port", "FirewallPort" },
			new string[] { "firewall_user", "FirewallUser" }, new string[] { "firewall_password", "FirewallPassword" }, new string[] { "firewall_type", "FirewallType" },
			new string[] { "sslcert", "SSLServerCert" }, new string[] { "timeout", "Timeout" }, new string[] { "logfile", "Logfile" }, new string[] { "verbosity", "Verbosity" } };

		private static void Default(Item input, string name, string value) {
			if (ErrorContext.fY(input.GetEntry(name)) && value != null) input.AddEntry(name, value);
		}

		private static Item Copy(Item input) {
			Item copy = new Item();
			ConnectionHelpers.CopyParameters(input, copy);
			return copy;
		}

		/// <summary>The columns of a script: its attr elements (kind "data") or the outputs of a procedure (kind "output").</summary>
		private ColumnInfo[] ScriptColumns(string table, string script, string kind) {
			List<ColumnInfo> list = new List<ColumnInfo>();
			if (kind == "output") {
				foreach (Match m in Regex.Matches(Info(script, null) ?? "", "<output\\s[^>]*?name=['\"]([^'\"]*)['\"]"))
					list.Add(new ColumnInfo(m.Groups[1].Value, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
				return list.ToArray();
			}
			foreach (Item row in new MetadataReader(connection, null).R(Info(script, null) ?? script)) {
				if (!StringHelper.EqualsIgnoreCase(row.GetEntry("info:type"), kind)) continue;
				RequestParameters extra = new RequestParameters();
				foreach (string key in row.GetNames()) if (key.StartsWith("other:", StringComparison.OrdinalIgnoreCase)) extra.Add(key, row.GetEntry(key));
				list.Add(ColumnFactory.Create(connection.GetCatalogName(), connection.GetSchemaName(), table, row.GetEntry("info:name"), ErrorContext.YI(row.GetEntry("info:columnsize"), "-1"), list.Count,
					ErrorContext.YI(row.GetEntry("info:datatype"), "string"), ErrorContext.ToBool(row.GetEntry("info:iskey"), false), true, null, row.GetEntry("info:description"), null, null,
					ErrorContext.ToBool(row.GetEntry("info:isreadonly"), false), extra, false));
			}
			return list.ToArray();
		}

		/// <summary>
		/// A sys_ table is the next layer's (the metadata tables) unless its script has a part per
		/// method (sys_data): the scripts of sys_tables, sys_tablecolumns and sys_views only list.
		/// </summary>
		private bool IsMetadataTable(string table, string script) {
			return next != null && table != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase) && (script == null || !script.Contains("<mirorel:script method="));
		}

		/// <summary>An attribute of the script's info element (null: the info element's text itself).</summary>
		private static string Info(string script, string attribute) {
			Match info = Regex.Match(script, "<mirorel:info\\s([^>]*)>(.*?)</mirorel:info>", RegexOptions.Singleline);
			if (!info.Success) return null;
			if (attribute == null) return info.Groups[2].Value;
			Match m = Regex.Match(info.Groups[1].Value, attribute + "\\s*=\\s*\"([^\"]*)\"");
			return m.Success ? System.Net.WebUtility.HtmlDecode(m.Groups[1].Value) : null;
		}

		private static string MethodOf(StatementType type) {
			switch (type) {
				case StatementType.INSERT: return "POST";
				case StatementType.UPDATE: return "MERGE";
				case StatementType.DELETE: return "DELETE";
				default: return "GET";
			}
		}

		/// <summary>The script part for the method (a procedure's script is one part).</summary>
		private static string Part(string script, string method) {
			if (method == null) return Regex.Replace(script, "<mirorel:info\\s.*?</mirorel:info>", "", RegexOptions.Singleline);
			Match m = Regex.Match(script, "<mirorel:script\\s+method=\"" + method + "\"\\s*>(.*?)</mirorel:script>", RegexOptions.Singleline);
			if (!m.Success) throw new ApiException("", "The operation is not supported on this table.");
			return m.Groups[1].Value;
		}

		/// <summary>Column = value criteria joined by AND become inputs under the column's name.</summary>
		private static void Criteria(SqlExpression expression, Item input) {
			SqlCondition condition = expression as SqlCondition;
			if (condition != null) {
				if (condition.GetLogicOp() == SqlLogicalOperator.And) {
					Criteria(condition.GetLeft(), input);
					Criteria(condition.GetRight(), input);
				}
				return;
			}
			SqlCriteria criteria = expression as SqlCriteria;
			if (criteria == null || criteria.GetOperator() != ComparisonType.EQUAL) return;
			SqlColumn column = criteria.GetLeft() as SqlColumn;
			SqlExpression value = criteria.GetRight();
			if (column == null) {
				column = criteria.GetRight() as SqlColumn;
				value = criteria.GetLeft();
			}
			if (column == null || column is SqlFormulaColumn || value is SqlColumn || value == null) return;
			SqlValue v = value.Evaluate();
			if (v.GetValueType() != SqlValueType.NULL) input.AddEntry(column.GetColumnName(), v.GetValueAsString(""));
		}
	}

	/// <summary>
	/// Rows of an operation as a result set: a column's value is the row's value under the
	/// column's name, read as the column's type.
	/// </summary>
	internal class RowResultSet : IResultSet {
		private readonly ColumnInfo[] columns;
		private readonly List<Item> rows;
		private int index = -1;

		public RowResultSet(ColumnInfo[] columns, List<Item> rows) {
			this.columns = columns;
			this.rows = rows;
		}

		public bool Previous() { if (index < 0) return false; index--; return index >= 0; }
		public bool Next() { if (index < rows.Count) index++; return index < rows.Count; }
		public bool Absolute(int row) { index = row - 1; return index >= 0 && index < rows.Count; }
		public void Close() { index = rows.Count; }
		public ColumnInfo[] GetMetadata() { return columns; }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return -1; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }

		public object GetValue(int colIndex) { return GetValue(colIndex, columns[colIndex].GetDataType()); }

		public object GetValue(int colIndex, int dataType) {
			string text = rows[index].GetEntry(columns[colIndex].GetColumnName());
			if (text == null) return null;
			try {
				switch (dataType) {
					case ColumnInfo.DATA_TYPE_BOOLEAN: return ErrorContext.ToBool(text, false);
					case ColumnInfo.DATA_TYPE_INTEGER: return int.Parse(text, NumberStyles.Any, CultureInfo.InvariantCulture);
					case ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, NumberStyles.Any, CultureInfo.InvariantCulture);
					case ColumnInfo.DATA_TYPE_DOUBLE: return double.Parse(text, NumberStyles.Any, CultureInfo.InvariantCulture);
					case ColumnInfo.DATA_TYPE_DECIMAL: return decimal.Parse(text, NumberStyles.Any, CultureInfo.InvariantCulture);
					case ColumnInfo.DATA_TYPE_DATE:
					case ColumnInfo.DATA_TYPE_TIMESTAMP: return DateTime.Parse(text, CultureInfo.InvariantCulture);
					default: return text;
				}
			} catch (FormatException) {
				return text;
			}
		}
	}
}

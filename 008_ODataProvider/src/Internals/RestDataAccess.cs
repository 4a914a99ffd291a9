using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The data access of Schema=REST: each job runs the operation its script in the REST catalog
	/// calls (sys_connect, sys_tables, sys_views, sys_tablecolumns, sys_data by the request method,
	/// a procedure's sharepointrestadoExecuteOperation by its operationname), through the
	/// operations of the site's _api service. The operation runs in the script runtime's context
	/// with the script's inputs and this connection, statement and parameters as its context
	/// values; its pushed items are the rows. Script text is not interpreted: a script that calls
	/// an operation the map does not name is refused.
	/// </summary>
	internal sealed class RestDataAccess : ProxyIDataAccess
	{
		private readonly SharePointConnection2 connection;
		private readonly SharePointCatalog catalog = SharePointCatalog.ForCatalog("REST");

		/// <summary>
		/// The operations the REST scripts call by name: the SharePoint forms of the OData
		/// operations, which point the request at the site's _api service.
		/// </summary>
		private static readonly Dictionary<string, Action<CommandArguments>> Operations = new Dictionary<string, Action<CommandArguments>>
		{
			{ "sharepointrestadoExecuteSearch", args => new ODataRootHandler().HandleRequest(args) },
			{ "sharepointrestadoExecuteInsert", args => new InsertEntityDirect().Execute(args) },
			{ "sharepointrestadoExecuteUpdate", args => new ServiceUpdateHandler().Process(args) },
			{ "sharepointrestadoExecuteDelete", args => new DeleteEntityWithApiUrl().Execute(args) },
			{ "sharepointrestadoTestConnection", args => new TestConnectionWithUrlOperation().Run(args) },
			{ "sharepointrestadoListTables", args => new SharePointListLister().Execute(args) },
			{ "sharepointrestadoListViews", args => new SharePointSiteTables().Execute(args) },
			{ "sharepointrestadoListColumns", args => new EntityTableCache().Execute(args) },
			{ "sharepointrestadoExecuteOperation", ExecuteOperation },
		};

		public RestDataAccess(SharePointConnection2 connection) : base(connection, null)
		{
			this.connection = connection;
		}

		public override void Connect() { }
		public override void Disconnect() { }
		public override void Reset() { }

		public override void TestConnection()
		{
			Run("SYS_CONNECT.RSD", null, new PropertyBag(), null, null);
		}

		public override TableInfo[] GetTables(string catalogName, string schema, string table)
		{
			return Tables("SYS_TABLES.RSD", "TABLE", table);
		}

		public override TableInfo[] GetViews(string catalogName, string schema, string view)
		{
			return Tables("SYS_VIEWS.RSD", "VIEW", view);
		}

		/// <summary>The tables (or views) the script's operation lists, each with the other: values it gives.</summary>
		private TableInfo[] Tables(string script, string type, string name)
		{
			List<TableInfo> tables = new List<TableInfo>();
			foreach (BuilderState row in Run(script, null, new PropertyBag(), null, null))
			{
				string tableName = row.GetValue("TableName");
				if (name != null && !StringHelper.EqualsIgnoreCase(name, tableName)) continue;
				System.Collections.Hashtable extra = new System.Collections.Hashtable(StringComparer.OrdinalIgnoreCase);
				foreach (string key in row.GetNames()) extra[key] = row.GetValue(key);
				tables.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), tableName, type, null, row.GetValue("Description"), false, extra));
			}
			return tables.ToArray();
		}

		/// <summary>The columns the column listing gives for the table (name, type, size, key, read-only, the other: values).</summary>
		public override ColumnInfo[] GetColumns(string catalogName, string schema, string table)
		{
			PropertyBag input = new PropertyBag();
			input.AU("tablename", table);
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (BuilderState row in Run("SYS_TABLECOLUMNS.RSD", null, input, null, null))
			{
				ColumnIndexMap extra = new ColumnIndexMap();
				foreach (string key in row.GetNames()) if (key.StartsWith("other:", StringComparison.OrdinalIgnoreCase)) extra[key] = row.GetValue(key);
				columns.Add(ColumnInfoFactory.C(connection.GetCatalogName(), connection.GetSchemaName(), table, row.GetValue("ColumnName"), row.GetValue("ColumnSize"), columns.Count, row.GetValue("DataTypeName") ?? row.GetValue("DataType"),
					StringHelper.ToBool(row.GetValue("IsKey"), false), StringHelper.ToBool(row.GetValue("IsReadOnly"), false), null, row.GetValue("Description"), null, null, false, null, false, false, null, extra));
			}
			return columns.ToArray();
		}

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
		{
			SqlParser parsed = query.GetQuery();
			SqlStatement statement = parsed == null ? null : parsed.GetStatement();
			if (statement == null || statement.GetTable() == null)
			{
				throw ErrorFactory2.Create("ExecutionException", "Only statements on a table are run here: {0}", parsed == null ? "" : parsed.GetOriginal());
			}
			SqlMemoryQuery.RefuseSubQueries(statement.GetCriteria());
			string table = ColumnInfoFactory.W(statement.GetTable().GetName());
			if (parsed.GetExec() != null) return ExecuteProcedure(table, parsed, parameters);
			if (parsed.GetSelect() != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase))
			{
				return new MetadataDataAccess(connection).ExecuteQuery(query, parameters, behavior);
			}
			PropertyBag input = new PropertyBag();
			input.AU("table", table);
			if (parsed.GetSelect() != null)
			{
				ColumnInfo[] columns = GetColumns(null, null, table);
				SharePointDataAccess.ColumnFinder.Refuse(statement.GetCriteria(), columns);
				return new RowsResultSet(SharePointDataAccess.Project(parsed.GetSelect(), columns), Run("SYS_DATA.RSD", "GET", input, parsed, parameters, columns).ToArray());
			}
			if (parsed.GetInsert() != null)
			{
				return new ResultSetOperation(Affected(Run("SYS_DATA.RSD", "POST", input, parsed, parameters)));
			}
			// UPDATE and DELETE change the items the WHERE selects, one request an item by its key.
			SqlQueryStatement select = SqlParser.Parse("SELECT * FROM [" + table + "]").GetSelect();
			select.SetCriteria(statement.GetCriteria());
			ColumnInfo[] all = GetColumns(null, null, table), keys = Array.FindAll(all, c => c.GetIsKey());
			SharePointDataAccess.ColumnFinder.Refuse(statement.GetCriteria(), all);
			int changed = 0;
			foreach (BuilderState row in Run("SYS_DATA.RSD", "GET", input, new SqlParser(select), parameters, all))
			{
				PropertyBag keyInput = new PropertyBag();
				keyInput.AU("table", table);
				foreach (ColumnInfo key in keys) keyInput.AU(key.GetExtraInfo("other:internalcolumnname") ?? key.GetColumnName(), row.GetValue(key.GetColumnName()));
				changed += Affected(Run("SYS_DATA.RSD", parsed.GetUpdate() != null ? "MERGE" : "DELETE", keyInput, parsed, parameters));
			}
			return new ResultSetOperation(changed);
		}

		/// <summary>The items an insert, update or delete changed, as its operation reports them (@affectedrows).</summary>
		private static int Affected(List<BuilderState> rows)
		{
			int affected = 0;
			foreach (BuilderState row in rows) affected += StringHelper.ToInt(row.GetValue("@affectedrows"), 0);
			return affected;
		}

		/// <summary>EXEC of a procedure of the REST schema: its script's operation with the EXEC's arguments and the operationname it sets; the rows under its outputs.</summary>
		private IResultSet ExecuteProcedure(string name, SqlParser parsed, QueryParameterCollection parameters)
		{
			string script = catalog.GetScript(name.ToUpperInvariant() + ".MIROREL");
			if (script == null) throw ErrorFactory2.Create("ExecutionException", "The procedure {0} is not found.", name);
			PropertyBag input = new PropertyBag();
			foreach (QueryParameter parameter in parameters)
			{
				object value = parameter.GetOriginalValue();
				input.AU(parameter.GetName().TrimStart('@'), value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			}
			Match operation = Regex.Match(script, "attr=\"operationname\"\\s+value=\"(\\w+)\"", RegexOptions.IgnoreCase);
			if (operation.Success) input.AU("operationname", operation.Groups[1].Value);
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (Match output in Regex.Matches(script, "<output\\s+name=[\"']([^\"']+)[\"'][^>]*?desc=[\"']([^\"']*)[\"']"))
			{
				columns.Add(ColumnInfoFactory.o("", "REST", name, output.Groups[1].Value, "2000", columns.Count, "string", false, true, "", output.Groups[2].Value, "", "", false, null, false));
			}
			return new RowsResultSet(columns.ToArray(), Run(name.ToUpperInvariant() + ".MIROREL", null, input, parsed, parameters).ToArray());
		}

		/// <summary>
		/// sharepointrestadoExecuteOperation, as the operation map (OperationDispatcher, which
		/// is not built) runs it: the inputs with the connection's settings and SSO cookie, to the
		/// operation of the operationname. The OAuth procedures run the Azure AD sign-in with the
		/// product's embedded client credentials (UrlOAuthRequestOperation, UrlOAuthSessionOperation on
		/// AzureADOAuth), which are hidden data: they are named here but not run.
		/// </summary>
		private static void ExecuteOperation(CommandArguments args)
		{
			string name = args.GetVariable("operationname");
			if (StringHelper.EqualsIgnoreCase(name, "GetOAuthAccessToken") || StringHelper.EqualsIgnoreCase(name, "GetOAuthAuthorizationURL") || StringHelper.EqualsIgnoreCase(name, "RefreshOAuthAccessToken"))
			{
				throw ErrorFactory2.Create("ExecutionException", "The procedure {0} signs in through Azure AD with the embedded client credentials, which are not decoded in this build.", name);
			}
			SharePointConnection2 connection = (SharePointConnection2)args.GetContextProperty("connection");
			BuilderState request = args.CreateItem();
			StringHelper.jL(args.GetVariables(), request, false);
			ConnectionAuthHelper.ApplyConnectionProperties(args, request, connection);
			SsoAuthenticator.ConfigureSsoCookie(connection, args, request);
			if (StringHelper.EqualsIgnoreCase(name, "DownloadDocument")) args.CallWithInput(new LibraryDocumentDownloadOperation(), request);
			else if (StringHelper.EqualsIgnoreCase(name, "DownloadAttachment")) args.CallWithInput(new SiteFileDownloadOperation(), request);
		}

		/// <summary>
		/// Runs the operation the script calls (for sys_data, in its part of the method) in the
		/// script runtime's context: the inputs, this connection, the statement and its parameters as
		/// the context's values. Gives the items it pushes.
		/// </summary>
		private List<BuilderState> Run(string scriptName, string method, PropertyBag inputs, SqlParser parsed, QueryParameterCollection parameters, ColumnInfo[] columns = null)
		{
			string script = catalog.GetScript(scriptName) ?? "";
			if (method != null)
			{
				Match part = Regex.Match(script, "<mirorel:script method=\"" + method + "\">(.*?)</mirorel:script>", RegexOptions.Singleline);
				script = part.Success ? part.Groups[1].Value : "";
			}
			Match call = Regex.Match(script, "<mirorel:call op=\"(\\w+)\"");
			Action<CommandArguments> operation;
			if (!call.Success || !Operations.TryGetValue(call.Groups[1].Value, out operation))
			{
				throw ErrorFactory2.Create("ExecutionException", "The script {0} runs a script that the operation map does not name, and scripts are not run here: there is no script runtime.", scriptName);
			}
			Rows rows = new Rows();
			ExecutionContext context = new ExecutionContext(inputs, rows);
			context.SetValue("connection", connection);
			context.SetValue("query", parsed);
			context.SetValue("parameters", parameters);
			operation(new BusItemCaller(context));
			if (!true.Equals(context.GetValue("filterincomplete"))) return rows.Items;
			// The filter carried the WHERE only in part: the whole WHERE on each item (but its conditions on pseudo columns), then the OFFSET and LIMIT.
			SqlQueryStatement select = parsed.GetSelect();
			SqlExpression criteria = SharePointDataAccess.WithoutPseudoColumns(select.GetCriteria(), columns);
			return SharePointDataAccess.Page(rows.Items.FindAll(row => criteria == null || true.Equals(SharePointDataAccess.Evaluate(criteria, row, parameters))), select);
		}

		/// <summary>The items an operation pushes, each a row under the names it gives.</summary>
		private sealed class Rows : IResponseHandler
		{
			public readonly List<BuilderState> Items = new List<BuilderState>();

			public void WriteItem(ExecutionContext context, PropertyBag item)
			{
				BuilderState row = new BuilderState();
				row.CopyFrom(item.Item);
				Items.Add(row);
			}
		}
	}
}

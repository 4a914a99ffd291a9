using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal static partial class ConfigAccess
	{
		/// <summary>The data access chain of a data connection: the site's lists and their items, over the services of the connection's schema (SOAP, REST).</summary>
		public static IDataAccess l(SharePointConnection2 connection, DataAccessOptions options)
		{
			if (StringHelper.EqualsIgnoreCase(connection.GetConnectionProperty("schema"), "REST")) return new RestDataAccess(connection);
			return new SharePointDataAccess(connection, options);
		}
	}

	/// <summary>
	/// The data access of a SharePoint site over its Lists.asmx service: the Lists view (its
	/// columns as the LISTS.RSD script of the SOAP schema declares them, its rows from
	/// GetListCollection) and every list as a table (its columns from GetList, its rows from
	/// GetListItems with the CAML the query builder makes of the WHERE and ORDER BY, page by page of
	/// PageSize items). What the CAML does not carry is filtered here; the select list picks the
	/// columns. The connection's URL, User, Password, Auth Scheme, Timeout and proxy settings
	/// configure each request. The sys_ tables are the connection's metadata (MetadataDataAccess).
	/// </summary>
	internal sealed class SharePointDataAccess : ProxyIDataAccess
	{
		private const string ListsView = "Lists";
		private readonly SharePointConnection2 connection;
		private readonly DataAccessOptions options;

		public SharePointDataAccess(SharePointConnection2 connection, DataAccessOptions options) : base(connection, null)
		{
			this.connection = connection;
			this.options = options;
		}

		public override void Connect() { }
		public override void Disconnect() { }
		public override void Reset() { }

		/// <summary>Reads the site's lists: the site answers with the credentials given.</summary>
		public override void TestConnection()
		{
			ReadLists();
		}

		public override TableInfo[] GetTables(string catalog, string schema, string table)
		{
			List<TableInfo> tables = new List<TableInfo>();
			foreach (string[] list in ReadLists())
			{
				if (table != null && !StringHelper.EqualsIgnoreCase(table, list[1])) continue;
				// As the table listing (ListTablesProvider) describes a list to the operations: its
				// internal name, template and default view.
				System.Collections.Hashtable extra = new System.Collections.Hashtable();
				extra["internaltablename"] = list[1];
				extra["basetemplate"] = SharePointConnectionBuilder.GetListTemplateName(list[3]) ?? "";
				extra["defaultviewurl"] = list[4];
				tables.Add(new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), list[1], "TABLE", null, list[2], false, extra));
			}
			return tables.ToArray();
		}

		public override TableInfo[] GetViews(string catalog, string schema, string view)
		{
			if (view != null && !StringHelper.EqualsIgnoreCase(view, ListsView)) return new TableInfo[0];
			return new TableInfo[] { new TableInfo(connection.GetCatalogName(), connection.GetSchemaName(), ListsView, "VIEW", null, "Lists the available lists in SharePoint.", false, null) };
		}

		public override ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			string[] operationView = Array.Find(OperationViews, v => StringHelper.EqualsIgnoreCase(table, v[0]));
			if (operationView != null) return ViewColumns(operationView[1], operationView[0]);
			return StringHelper.EqualsIgnoreCase(table, ListsView) ? ListsColumns() : ReadListColumns(table).W();
		}

		/// <summary>A SELECT on the Lists view or on a list; other statements are not run by this data access.</summary>
		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
		{
			SqlParser parsed = query.GetQuery();
			if (parsed != null && parsed.GetExec() != null)
			{
				return ExecuteProcedure(parsed, parameters);
			}
			if (parsed != null) SqlMemoryQuery.RefuseSubQueries(parsed.GetStatement().GetCriteria());
			if (parsed != null && (parsed.GetInsert() != null || parsed.GetUpdate() != null || parsed.GetDelete() != null) && parsed.GetStatement().GetTable() != null)
			{
				return new ResultSetOperation(Write(parsed, parameters));
			}
			SqlQueryStatement select = query.GetQuery() == null ? null : query.GetQuery().GetSelect();
			if (select == null || select.GetTable() == null)
			{
				throw ErrorFactory2.Create("ExecutionException", "Only SELECT statements on the Lists view and on lists are run here: {0}", query.GetQuery() == null ? "" : query.GetQuery().GetOriginal());
			}
			string table = ColumnInfoFactory.W(select.GetTable().GetName());
			if (table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase))
			{
				return new MetadataDataAccess(connection).ExecuteQuery(query, parameters, behavior);
			}
			if (select.IsJoinQuery() || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0))
			{
				throw ErrorFactory2.Create("ExecutionException", "Joins and GROUP BY are not evaluated here: {0}", query.GetQuery().GetOriginal());
			}
			ColumnInfo[] columns;
			List<BuilderState> rows;
			string[] operationView = Array.Find(OperationViews, v => StringHelper.EqualsIgnoreCase(table, v[0]));
			if (StringHelper.EqualsIgnoreCase(table, ListsView))
			{
				columns = ListsColumns();
				rows = ListsRows();
				rows = Order(rows, select);
			}
			else if (operationView != null)
			{
				columns = ViewColumns(operationView[1], operationView[0]);
				rows = Order(OperationRows(operationView, select.GetCriteria(), parameters), select);
			}
			else
			{
				ColumnResolver listColumns = ReadListColumns(table);
				columns = listColumns.W();
				ColumnFinder.Refuse(select.GetCriteria(), columns);
				rows = ListItemRows(table, select, listColumns, parameters);
			}
			if (select.GetCriteria() != null)
			{
				SqlExpression criteria = WithoutPseudoColumns(select.GetCriteria(), columns);
				rows = rows.FindAll(row => criteria == null || true.Equals(Evaluate(criteria, row, parameters)));
			}
			return new RowsResultSet(Project(select, columns), Page(rows, select).ToArray());
		}

		/// <summary>The rows from the OFFSET on, as many as the LIMIT takes.</summary>
		internal static List<BuilderState> Page(List<BuilderState> rows, SqlQueryStatement select)
		{
			int offset = Math.Max(select.GetOffset(), 0), limit = select.GetLimit();
			if (offset > 0 || limit >= 0)
			{
				rows = rows.GetRange(Math.Min(offset, rows.Count), limit >= 0 ? Math.Min(limit, Math.Max(rows.Count - offset, 0)) : Math.Max(rows.Count - offset, 0));
			}
			return rows;
		}

		/// <summary>
		/// INSERT, UPDATE and DELETE on a list run the list item operations of the procedure map
		/// (InsertListItemOperation, ListUpdateOperation, DeleteListItemOperation, which send through
		/// AddListItemActivity, UpdateListItem and DeleteItemCall) with the list and each value under
		/// its column's name as their inputs. UPDATE and DELETE change the items the WHERE selects,
		/// one request an item by its ID. Gives the number of items changed.
		/// </summary>
		private int Write(SqlParser parsed, QueryParameterCollection parameters)
		{
			SqlStatement statement = parsed.GetStatement();
			string table = ColumnInfoFactory.W(statement.GetTable().GetName());
			if (StringHelper.EqualsIgnoreCase(table, ListsView) || table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase))
			{
				throw ErrorFactory2.Create("ExecutionException", "The {0} table cannot be changed.", table);
			}
			if (StringHelper.EqualsIgnoreCase(table, "Views")) return WriteViews(parsed, parameters);
			ColumnResolver listColumns = ReadListColumns(table);
			ColumnInfo[] columns = listColumns.W();
			ColumnFinder.Refuse(statement.GetCriteria(), columns);
			if (parsed.GetInsert() != null)
			{
				int added = 0;
				foreach (SqlCollection<SqlExpression> values in parsed.GetInsert().GetValues())
				{
					PropertyBag input = WriteInputs(table);
					SqlCollection<SqlColumn> names = statement.GetColumns();
					for (int i = 0; i < names.Size(); i++)
					{
						AddValue(input, Column(columns, names.Get(i).GetColumnName()), Evaluate(values.Get(i), null, parameters));
					}
					RunOperation(new InsertListItemOperation(), input, parsed, parameters);
					added++;
				}
				return added;
			}
			SqlQueryStatement select = SqlParser.Parse("SELECT * FROM [" + table + "]").GetSelect();
			select.SetCriteria(statement.GetCriteria());
			List<BuilderState> rows = ListItemRows(table, select, listColumns, parameters);
			if (statement.GetCriteria() != null)
			{
				SqlExpression criteria = WithoutPseudoColumns(statement.GetCriteria(), columns);
				rows = rows.FindAll(row => criteria == null || true.Equals(Evaluate(criteria, row, parameters)));
			}
			ColumnInfo key = Array.Find(columns, c => c.GetIsKey());
			if (key == null) throw ErrorFactory2.Create("ExecutionException", "The {0} list has no ID column.", table);
			foreach (BuilderState row in rows)
			{
				PropertyBag input = WriteInputs(table);
				input.AU(key.GetColumnName(), row.GetValue(key.GetColumnName()));
				if (parsed.GetDelete() != null)
				{
					RunOperation(new DeleteListItemOperation(), input, parsed, parameters);
					continue;
				}
				foreach (SqlColumn set in statement.GetColumns())
				{
					AddValue(input, Column(columns, set.GetColumnName()), Evaluate(set.GetValueExpr(), row, parameters));
				}
				RunOperation(new ListUpdateOperation(), input, parsed, parameters);
			}
			return rows.Count;
		}

		/// <summary>
		/// EXEC of a procedure of the SOAP schema: its script calls an operation by name with the
		/// procedure's inputs: sharepointadoExecuteOperation, the operation map (OperationExecutor),
		/// with the operationname the script sets; sharepointadoUploadDocument (DocumentUploader) and
		/// sharepointadoCreateSchema (SchemaGenerator). That operation runs in the script runtime's
		/// context with the EXEC's arguments as its inputs and this connection, statement and
		/// parameters as its context values. The items it pushes are the rows, under the
		/// procedure's outputs (without the operations' sps: prefix). A procedure whose script
		/// calls anything else (or renames its inputs, as CopyDocument's does) is refused: script
		/// text is not interpreted here.
		/// </summary>
		private IResultSet ExecuteProcedure(SqlParser parsed, QueryParameterCollection parameters)
		{
			string name = ColumnInfoFactory.W(parsed.GetExec().GetTable().GetName());
			string script = SharePointCatalog.ForCatalog("SOAP").GetScript(name.ToUpperInvariant() + ".MIROREL");
			if (script == null) throw ErrorFactory2.Create("ExecutionException", "The procedure {0} is not found.", name);
			Match call = Regex.Match(script, "op=[\"'](\\w+)[\"']");
			Match operation = Regex.Match(script, "attr=\"(?:globalin\\.|_input\\.)?operationname\"\\s+value=\"(\\w+)\"");
			ConnectionCommandBase run = null;
			if (call.Success && call.Groups[1].Value == "sharepointadoExecuteOperation" && operation.Success) run = new OperationExecutor();
			else if (call.Success && call.Groups[1].Value == "sharepointadoUploadDocument") run = new DocumentUploader();
			else if (call.Success && call.Groups[1].Value == "sharepointadoCreateSchema") run = new SchemaGenerator();
			if (run == null)
			{
				throw ErrorFactory2.Create("ExecutionException", "The procedure {0} runs a script that the operation map does not name, and scripts are not run here: there is no script runtime.", name);
			}
			PropertyBag inputs = new PropertyBag();
			foreach (QueryParameter parameter in parameters)
			{
				object value = parameter.GetOriginalValue();
				inputs.AU(parameter.GetName().TrimStart('@'), value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			}
			if (operation.Success) inputs.AU("operationname", operation.Groups[1].Value);
			List<BuilderState> rows = RunOperation(run, inputs, parsed, parameters);
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (Match output in Regex.Matches(script, "<output\\s+name=[\"']([^\"']+)[\"'](?:\\s+xs:type=[\"']([^\"']+)[\"'])?[^>]*?desc=[\"']([^\"']*)[\"']"))
			{
				columns.Add(ColumnInfoFactory.o("", "SOAP", name, output.Groups[1].Value, "2000", columns.Count, output.Groups[2].Success ? output.Groups[2].Value : "string", false, true, "", output.Groups[3].Value, "", "", false, null, false));
			}
			return new RowsResultSet(columns.ToArray(), rows.ToArray());
		}

		/// <summary>The items a procedure's operation pushes, each a row (names without their namespace prefix).</summary>
		private sealed class ProcedureRows : IResponseHandler
		{
			public readonly List<BuilderState> Rows = new List<BuilderState>();

			public void WriteItem(ExecutionContext context, PropertyBag item)
			{
				BuilderState row = new BuilderState();
				row.CopyFrom(PropertyBag.Normalize(item, true).GetProperties());
				Rows.Add(row);
			}
		}

		private static ColumnInfo Column(ColumnInfo[] columns, string name)
		{
			ColumnInfo found = Array.Find(columns, c => StringHelper.EqualsIgnoreCase(c.GetColumnName(), name));
			if (found == null) throw ErrorFactory2.Create("ExecutionException", "The {0} column is not found.", name);
			return found;
		}

		/// <summary>
		/// INSERT, UPDATE and DELETE on the Views view run the view operation (ListViewOperation)
		/// with spsAddView, spsUpdateView or spsDeleteView, as the view's script does: an INSERT
		/// with its values; an UPDATE or DELETE for each view the WHERE selects, by its ID, an
		/// UPDATE with the view's values and the SET's in their place. Gives the number of views.
		/// </summary>
		private int WriteViews(SqlParser parsed, QueryParameterCollection parameters)
		{
			SqlStatement statement = parsed.GetStatement();
			if (parsed.GetInsert() != null)
			{
				int added = 0;
				foreach (SqlCollection<SqlExpression> values in parsed.GetInsert().GetValues())
				{
					BuilderState input = new BuilderState();
					for (int i = 0; i < statement.GetColumns().Size(); i++)
					{
						object value = Evaluate(values.Get(i), null, parameters);
						input.PutValue(statement.GetColumns().Get(i).GetColumnName(), value == null ? "" : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
					}
					RunViewOperation("spsAddView", input, parsed, parameters);
					added++;
				}
				return added;
			}
			List<BuilderState> rows = OperationRows(Array.Find(OperationViews, v => v[0] == "Views"), statement.GetCriteria(), parameters);
			if (statement.GetCriteria() != null)
			{
				SqlExpression criteria = statement.GetCriteria();
				rows = rows.FindAll(row => true.Equals(Evaluate(criteria, row, parameters)));
			}
			foreach (BuilderState row in rows)
			{
				BuilderState input = new BuilderState();
				input.CopyFrom(row);
				if (parsed.GetUpdate() != null)
				{
					foreach (SqlColumn set in statement.GetColumns())
					{
						object value = Evaluate(set.GetValueExpr(), row, parameters);
						input.PutValue(set.GetColumnName(), value == null ? "" : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
					}
				}
				RunViewOperation(parsed.GetUpdate() != null ? "spsUpdateView" : "spsDeleteView", input, parsed, parameters);
			}
			return rows.Count;
		}

		/// <summary>Runs the view operation (ListViewOperation) with the operation name and the inputs; gives the views it pushes.</summary>
		private List<BuilderState> RunViewOperation(string operationName, BuilderState input, SqlParser parsed, QueryParameterCollection parameters)
		{
			PropertyBag inputs = new PropertyBag();
			inputs.Item.CopyFrom(input);
			inputs.AU("operationname", operationName);
			return RunOperation(new ListViewOperation(), inputs, parsed, parameters);
		}

		/// <summary>A value of the statement under its column's name, as the list item operations read it (null as "").</summary>
		private static void AddValue(PropertyBag input, ColumnInfo column, object value)
		{
			input.AU(column.GetColumnName(), value == null ? "" : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
		}

		/// <summary>The inputs of a list item operation of the procedure map: the list (table).</summary>
		private static PropertyBag WriteInputs(string table)
		{
			PropertyBag input = new PropertyBag();
			input.AU("table", table);
			return input;
		}

		/// <summary>
		/// Runs an operation of the procedure map in the script runtime's context: the inputs, this
		/// connection, the statement and its parameters as the context's values. Gives the items it pushes.
		/// </summary>
		private List<BuilderState> RunOperation(ConnectionCommandBase operation, PropertyBag inputs, SqlParser parsed, QueryParameterCollection parameters)
		{
			ProcedureRows rows = new ProcedureRows();
			ExecutionContext context = new ExecutionContext(inputs, rows);
			context.SetValue("connection", connection);
			context.SetValue("query", parsed);
			context.SetValue("parameters", parameters);
			ExecutionContext.Run(operation, new BusItemCaller(context));
			return rows.Rows;
		}

		/// <summary>The inputs of a list item operation: the list, the site and the connection's credentials, authentication, timeout and proxy.</summary>
		private BuilderState OperationInputs(string listName)
		{
			BuilderState input = new BuilderState();
			input.PutValue("list", listName);
			input.PutValue("siteurl", connection.GetConnectionProperty("URL"));
			input.PutValue("user", connection.GetConnectionProperty("User") ?? "");
			input.PutValue("password", connection.GetConnectionProperty("Password") ?? "");
			input.PutValue("edition", (connection.GetConnectionProperty("SharePointEdition") ?? "").Replace(" ", "").ToLowerInvariant());
			input.PutValue("authscheme", connection.GetConnectionProperty("AuthScheme") ?? "NTLM");
			ColumnProvider.c(input, connection);
			return input;
		}

		/// <summary>The rows in the order the ORDER BY gives (the lists, which GetListCollection gives unordered).</summary>
		private static List<BuilderState> Order(List<BuilderState> rows, SqlQueryStatement select)
		{
			SqlCollection<SqlOrderSpec> order = select.GetOrderBy();
			if (order == null || order.Size() == 0) return rows;
			List<BuilderState> sorted = new List<BuilderState>(rows);
			Comparison<BuilderState> compare = (a, b) =>
			{
				foreach (SqlOrderSpec spec in order)
				{
					SqlColumn column = spec.GetExpr() as SqlColumn;
					if (column == null) continue;
					object x = a.GetValue(column.GetColumnName()), y = b.GetValue(column.GetColumnName());
					int result = x == null ? (y == null ? 0 : -1) : y == null ? 1 : ComparisonHelper.Order(x, y);
					if (result != 0) return spec.GetOrder() == SortOrder.Desc ? -result : result;
				}
				return 0;
			};
			// A stable sort: rows that compare equal keep the order the site gave them.
			for (int i = 1; i < sorted.Count; i++)
			{
				BuilderState row = sorted[i];
				int j = i - 1;
				while (j >= 0 && compare(sorted[j], row) > 0) { sorted[j + 1] = sorted[j]; j--; }
				sorted[j + 1] = row;
			}
			return sorted;
		}

		/// <summary>The columns the select list names (all for *), as the list's columns describe them.</summary>
		internal static ColumnInfo[] Project(SqlQueryStatement select, ColumnInfo[] columns)
		{
			List<ColumnInfo> picked = new List<ColumnInfo>();
			foreach (SqlColumn column in select.GetColumns())
			{
				if (column.GetColumnName() == "*")
				{
					picked.AddRange(columns);
					continue;
				}
				ColumnInfo found = Array.Find(columns, c => StringHelper.EqualsIgnoreCase(c.GetColumnName(), column.GetColumnName()));
				if (found == null) throw ErrorFactory2.Create("ExecutionException", "The {0} column is not found.", column.GetColumnName());
				picked.Add(!column.HasAlias() ? found : ColumnInfo.CreateFrom(found, picked.Count, found.GetCatalogName(), found.GetSchemaName(), found.GetTableName(), found.GetTableName(),
					found.GetColumnName(), column.GetAlias(), found.GetDataType(), found.GetBinaryDataType(), found.GetColumnSize(), found.GetPrecision(), found.GetScale(),
					found.GetIsDbGenerated(), found.GetIsOwnedByDB(), found.GetIsHidden(), found.GetIsNullable(), found.GetIsReadonly(), found.GetIsKey(), found.GetIsAutoIncrement(), found.GetDescription(), found.GetReference()));
			}
			return picked.ToArray();
		}

		private static readonly ComparisonHelper comparer = new ComparisonHelper();

		/// <summary>The value of a WHERE expression on a row: conditions, comparisons, arithmetic, the row's columns, values and bound parameters.</summary>
		internal static object Evaluate(SqlExpression expression, BuilderState row, QueryParameterCollection parameters)
		{
			if (expression == null) return null;
			if (expression is SqlCondition)
			{
				SqlCondition condition = (SqlCondition)expression;
				bool? left = Truth(Evaluate(condition.GetLeft(), row, parameters)), right = Truth(Evaluate(condition.GetRight(), row, parameters));
				if (condition.GetLogicOp() == SqlLogicalOperator.Or) return left == true || right == true ? true : left == null || right == null ? null : (object)false;
				return left == false || right == false ? false : left == null || right == null ? null : (object)true;
			}
			if (expression is SqlConditionNot) return !Truth(Evaluate(((SqlConditionNot)expression).GetCondition(), row, parameters));
			if (expression is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)expression;
				object left = Evaluate(criteria.GetLeft(), row, parameters), right = Evaluate(criteria.GetRight(), row, parameters);
				// Three-valued, as the engine's conditions: a NULL compared is unknown (null), which neither the condition nor its NOT takes.
				if ((left == null || right == null) && criteria.GetOperator() != ComparisonType.IS && criteria.GetOperator() != ComparisonType.IS_NOT) return null;
				return comparer.Compare(left, right, criteria.GetOperator());
			}
			// A function (a SqlColumn too) is no column of the row: refused as the engine refuses an expression it does not evaluate in memory.
			if (expression is SqlColumn && !(expression is SqlGeneralColumn)) throw new NotSupportedException("The expression " + expression + " is not evaluated in memory.");
			if (expression is SqlColumn) return row.GetValue(((SqlColumn)expression).GetColumnName());
			if (expression is SqlExpressionList)
			{
				SqlExpression[] items = ((SqlExpressionList)expression).GetExprList();
				object[] values = new object[items.Length];
				for (int i = 0; i < items.Length; i++) values[i] = Evaluate(items[i], row, parameters);
				return values;
			}
			if (SqlValueExpression.IsParameter(expression))
			{
				QueryParameter parameter = ColumnInfoProvider.u(parameters, ((SqlValueExpression)expression).GetParameterName());
				if (parameter == null) throw ErrorFactory2.Create("ExecutionException", "Parameter {0} was not found in the parameter collection.", ((SqlValueExpression)expression).GetParameterName());
				return parameter.GetOriginalValue();
			}
			if (expression is SqlOperationExpression)
			{
				SqlOperationExpression operation = (SqlOperationExpression)expression;
				expression = new SqlOperationExpression(operation.GetOperator(), Bound(Evaluate(operation.GetLeft(), row, parameters)), Bound(Evaluate(operation.GetRight(), row, parameters)));
			}
			SqlValue value = expression.Evaluate();
			return value.GetValueType() == SqlValueType.NULL ? null : value.GetValueAsString((string)null);
		}

		/// <summary>A condition's value as true, false or unknown (null).</summary>
		private static bool? Truth(object value)
		{
			return value == null ? (bool?)null : true.Equals(value);
		}

		/// <summary>The WHERE without its AND-ed comparisons on a pseudo column, an input of the request (SOAP: IsPseudoColumn; REST: its internal name EvdeFen.…, as the translator reads it), as the engine's SqlMemoryQuery leaves them to the source; null when none is left.</summary>
		internal static SqlExpression WithoutPseudoColumns(SqlExpression criteria, ColumnInfo[] columns)
		{
			SqlCondition and = criteria as SqlCondition;
			if (and != null && and.GetLogicOp() == SqlLogicalOperator.And)
			{
				SqlExpression left = WithoutPseudoColumns(and.GetLeft(), columns), right = WithoutPseudoColumns(and.GetRight(), columns);
				return left == null || right == null ? left ?? right : new SqlCondition(left, SqlLogicalOperator.And, right);
			}
			Predicate<SqlExpression> pseudo = side => side is SqlGeneralColumn && Array.Exists(columns, c => StringHelper.EqualsIgnoreCase(c.GetColumnName(), ((SqlColumn)side).GetColumnName()) && (StringHelper.ToBool(c.GetExtraInfo("IsPseudoColumn"), false) || (c.GetExtraInfo("other:internalcolumnname") ?? "").StartsWith("EvdeFen.")));
			return criteria is SqlCriteria && (pseudo(((SqlCriteria)criteria).GetLeft()) || pseudo(((SqlCriteria)criteria).GetRight())) ? null : criteria;
		}

		/// <summary>Refuses a column of the WHERE that the list does not have, as the CAML does (CamlQueryBuilder), before any item is read.</summary>
		internal sealed class ColumnFinder : SqlModifier
		{
			private ColumnInfo[] columns;

			public static void Refuse(SqlExpression criteria, ColumnInfo[] columns)
			{
				if (criteria != null) new ColumnFinder { columns = columns }.Visit(criteria);
			}

			protected override SqlColumn Visit(SqlColumn column)
			{
				if (column is SqlGeneralColumn && !Array.Exists(columns, c => StringHelper.EqualsIgnoreCase(c.GetColumnName(), column.GetColumnName()))) throw ErrorFactory2.Create("ExecutionException", "The {0} column is not found.", column.GetColumnName());
				return base.Visit(column);
			}
		}

		/// <summary>A value of the row as an operand of the engine's operation: a number when it reads as one, as the comparisons take it.</summary>
		private static SqlValueExpression Bound(object value)
		{
			string text = value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
			decimal number;
			return new SqlValueExpression(text == null || ComparisonHelper.TryNumber(value, out number) ? SqlValueType.NUMBER : SqlValueType.STRING, text);
		}

		/// <summary>Sets up a client of the site with the connection's settings.</summary>
		private T Configure<T>(T client) where T : SharePointSoapClient
		{
			SharePointSoapClient settings = client;
			settings.SetSiteUrl(connection.GetConnectionProperty("URL"));
			settings.SetMethodName(connection.GetConnectionProperty("User") ?? "");
			settings.SetMethodNamespace(connection.GetConnectionProperty("Password") ?? "");
			string edition = (connection.GetConnectionProperty("SharePointEdition") ?? "").Replace(" ", "").ToLowerInvariant();
			if (edition == "sharepointonline" || edition == "online")
			{
				settings.SetState(7);
			}
			else
			{
				switch ((connection.GetConnectionProperty("AuthScheme") ?? "NTLM").ToLowerInvariant())
				{
					case "basic": settings.SetState(0); break;
					case "digest": settings.SetState(1); break;
					case "none": settings.SetState(3); break;
					case "negotiate": settings.SetState(5); break;
					case "forms": settings.SetState(6); break;
					default: settings.SetState(4); break;
				}
			}
			int timeout = connection.GetIntProperty("Timeout", 60);
			if (timeout > 0) settings.bj(timeout);
			string proxyServer = connection.GetConnectionProperty("ProxyServer");
			if (!StringHelper.IsNullOrEmpty(proxyServer))
			{
				System.Net.WebProxy proxy = new System.Net.WebProxy(proxyServer, connection.GetIntProperty("ProxyPort", 80));
				string proxyUser = connection.GetConnectionProperty("ProxyUser");
				if (!StringHelper.IsNullOrEmpty(proxyUser)) proxy.Credentials = new System.Net.NetworkCredential(proxyUser, connection.GetConnectionProperty("ProxyPassword"));
				settings.rN(proxy);
			}
			return client;
		}

		/// <summary>The lists of the site (GetListCollection): id, title, description, template, url, item count, created, modified.</summary>
		private List<string[]> ReadLists()
		{
			ListReader reader = new ListReader();
			ListService client = Configure(new ListService(reader, new object()));
			client.SendMessage();
			return reader.Lists;
		}

		private List<BuilderState> ListsRows()
		{
			List<BuilderState> rows = new List<BuilderState>();
			foreach (string[] list in ReadLists())
			{
				BuilderState row = new BuilderState();
				row.PutValue("ID", list[0]);
				row.PutValue("Title", list[1]);
				row.PutValue("Description", list[2]);
				row.PutValue("BaseTemplate", list[3]);
				row.PutValue("Url", list[4]);
				row.PutValue("ItemCount", list[5]);
				row.PutValue("Created", list[6]);
				row.PutValue("Item_Modified", list[7]);
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>The columns of the Lists view as its script in the SOAP schema declares them (name, type, key, description).</summary>
		private static ColumnInfo[] ListsColumns()
		{
			return ViewColumns("LISTS.RSD", ListsView);
		}

		/// <summary>The columns of a view as its script in the SOAP schema declares them (name, without the # of a writable one, type, key, description).</summary>
		private static ColumnInfo[] ViewColumns(string scriptName, string view)
		{
			string script = SharePointCatalog.ForCatalog("SOAP").GetScript(scriptName);
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (Match attr in Regex.Matches(script ?? "", "<attr\\s+name=\"([^\"]+)\"\\s+xs:type=\"([^\"]+)\"[^>]*?(key=\"true\")?[^>]*?desc=\"([^\"]*)\""))
			{
				string name = attr.Groups[1].Value.TrimEnd('#');
				columns.Add(ColumnInfoFactory.o("", "SOAP", view, name, "2000", columns.Count, attr.Groups[2].Value, attr.Groups[3].Success, true, "", attr.Groups[4].Value, "", "", false, null, false));
			}
			return columns.ToArray();
		}

		/// <summary>
		/// The views the site's directory operations answer, as their scripts call them: the view, its
		/// script, and the inputs (the WHERE gives them by =) the operation takes.
		/// </summary>
		private static readonly string[][] OperationViews =
		{
			new string[] { "Users", "USERS.RSD", "Group", "Role" },
			new string[] { "Roles", "ROLES.RSD", "UserName", "GroupName" },
			new string[] { "Groups", "GROUPS.RSD", "UserName" },
			new string[] { "Permissions", "PERMISSIONS.RSD", "ObjectName", "ObjectType", "ItemID" },
			new string[] { "Attachments", "ATTACHMENTS.RSD", "List", "ItemID" },
			new string[] { "Views", "VIEWS.RSD", "List", "ViewID", "ID" },
			new string[] { "Subsites", "SUBSITES.RSD" },
			new string[] { "FileVersions", "FILEVERSIONS.RSD", "Library", "File" },
		};

		/// <summary>
		/// The rows of a view its operation gives (ListUsers, ListRoles, ListGroupsActivity, ObjectPermissionsActivity, ListAttachmentsActivity,
		/// ListViews, GetSubsite, ListFileVersions), run with the connection's settings and the inputs the WHERE gives; each row
		/// carries the inputs, as the WHERE names them. An attachment is named by the end of its URL.
		/// The views are listed by the view operation (ListViewOperation, spsListViews), which gives
		/// a view's ID as its list and view id (list|viewid).
		/// </summary>
		private List<BuilderState> OperationRows(string[] view, SqlExpression criteria, QueryParameterCollection parameters)
		{
			BuilderState input = OperationInputs(null);
			for (int i = 2; i < view.Length; i++)
			{
				SqlExpression given = criteria == null ? null : ColumnInfoProvider.G(criteria, view[i], false);
				if (given != null) input.PutValue(view[i], Convert.ToString(Evaluate(given, null, parameters), System.Globalization.CultureInfo.InvariantCulture));
			}
			CommandArguments args = new CommandArguments(input);
			if (view[0] == "Users") new ListUsers().Execute(args);
			else if (view[0] == "Roles") new ListRoles().Execute(args);
			else if (view[0] == "Groups") new ListGroupsActivity().Execute(args);
			else if (view[0] == "Permissions")
			{
				// With an ItemID the script lists the item's members (sharepointadoListMembers), which this provider does not have.
				if (!StringHelper.IsNullOrEmpty(input.GetValue("ItemID"))) throw ErrorFactory2.Create("ExecutionException", "The members of an item (Permissions with an ItemID) are not listed in this build.");
				new ObjectPermissionsActivity().Execute(args);
			}
			else if (view[0] == "Subsites") new GetSubsite().Execute(args);
			else if (view[0] == "FileVersions")
			{
				if (StringHelper.IsNullOrEmpty(input.GetValue("Library"))) throw ErrorFactory2.Create("ExecutionException", "A Library must be specified when selecting available file versions from FileVersions.");
				if (StringHelper.IsNullOrEmpty(input.GetValue("File"))) throw ErrorFactory2.Create("ExecutionException", "A File must be specified when selecting the available file versions from FileVersions.");
				new ListFileVersions().Execute(args);
			}
			else if (view[0] == "Attachments")
			{
				if (StringHelper.IsNullOrEmpty(input.GetValue("List")) || StringHelper.IsNullOrEmpty(input.GetValue("ItemID"))) throw ErrorFactory2.Create("ExecutionException", "Both a List and an ItemId must be specified to return Attachments.");
				new ListAttachmentsActivity().Execute(args);
			}
			else
			{
				if (StringHelper.IsNullOrEmpty(input.GetValue("List")) && StringHelper.IsNullOrEmpty(input.GetValue("ID"))) throw ErrorFactory2.Create("ExecutionException", "Please specify the List you are requesting Views for in your query.");
				args.GetRows().AddRange(RunViewOperation("spsListViews", input, null, parameters));
			}
			List<BuilderState> rows = new List<BuilderState>();
			foreach (BuilderState row in args.GetRows())
			{
				for (int i = 2; i < view.Length; i++) if (input.GetValue(view[i]) != null) row.PutValue(view[i], input.GetValue(view[i]));
				string url = row.GetValue("Url");
				if (url != null) row.PutValue("Name", url.Substring(url.LastIndexOf('/') + 1));
				if (view[0] == "FileVersions") row.PutValue("ID", row.GetValue("version"));
				rows.Add(row);
			}
			return rows;
		}

		/// <summary>
		/// The columns of a list (GetList): named by their display names (by their internal names when
		/// UseDisplayNames is false), each keeping its internal name and SharePoint type for the CAML.
		/// </summary>
		private ColumnResolver ReadListColumns(string listName)
		{
			ListReader reader = new ListReader();
			ListService client = Configure(new ListService(reader, new object()));
			client.SetMethodName(listName);
			bool displayNames = connection.GetBoolProperty("UseDisplayNames", true);
			ColumnResolver columns = new ColumnResolver();
			foreach (string[] field in reader.Fields)
			{
				string type = field[0], internalName = field[1];
				string name = displayNames && !StringHelper.IsNullOrEmpty(field[2]) ? field[2] : internalName;
				if (columns.FindIndex(null, name) >= 0) continue;
				SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
				extra.Add("internalcolumnname", internalName);
				extra.Add("other:datasourcedatatype", type);
				int dataType = DataTypeOf(type);
				bool isKey = StringHelper.EqualsIgnoreCase(internalName, "ID");
				columns.Y(new ColumnInfo(columns.e(), name, connection.GetCatalogName(), connection.GetSchemaName(), listName, name, dataType, dataType == ColumnInfo.DATA_TYPE_VARCHAR ? 2000 : 0, 0, 0, type,
					false, false, false, !isKey && field[3] != "True", isKey, isKey, isKey, "", "", extra));
			}
			// With PseudoColumns=*=* the list also has the inputs of GetListItems that the SOAP catalog's SYS_TABLECOLUMNS.RSD adds (CAMLQuery, QueryOptions, ViewId).
			if (StringHelper.EqualsIgnoreCase(connection.GetConnectionProperty("PseudoColumns"), "*=*"))
			{
				foreach (Match pseudo in Regex.Matches(SharePointCatalog.ForCatalog("SOAP").GetScript("SYS_TABLECOLUMNS.RSD"), "\"column.ColumnName\" value=\"(\\w+)\".*?\"column.Description\" value=\"([^\"]*)\""))
				{
					SharePointProvider.RequestParameters extra = new SharePointProvider.RequestParameters();
					extra.Add("internalcolumnname", pseudo.Groups[1].Value);
					extra.Add("IsPseudoColumn", "true");
					columns.Y(new ColumnInfo(columns.e(), pseudo.Groups[1].Value, connection.GetCatalogName(), connection.GetSchemaName(), listName, pseudo.Groups[1].Value, ColumnInfo.DATA_TYPE_VARCHAR, 2000, 0, 0, "string",
						false, false, false, true, false, false, false, pseudo.Groups[2].Value, "", extra));
				}
			}
			return columns;
		}

		private static int DataTypeOf(string sharePointType)
		{
			switch ((sharePointType ?? "").ToLowerInvariant())
			{
				case "counter": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
				case "number": case "currency": return ColumnInfo.DATA_TYPE_DOUBLE;
				case "datetime": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "boolean": return ColumnInfo.DATA_TYPE_BOOLEAN;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}

		/// <summary>The items of a list (GetListItems with the CAML of the WHERE and ORDER BY), each column's value from its ows_ field.</summary>
		private List<BuilderState> ListItemRows(string listName, SqlQueryStatement select, ColumnResolver columns, QueryParameterCollection parameters)
		{
			string version = (connection.GetConnectionProperty("SharePointEdition") ?? "").Replace(" ", "").ToLowerInvariant() == "sharepointonline" ? "sharepointonline" : "sharepoint2013";
			string caml = new CamlQueryBuilder().BuildViewQuery("CAMLQuery", select, columns, version, false, true);
			ItemReader reader = new ItemReader();
			ListItemsClient client = Configure(new ListItemsClient(reader, new object()));
			client.SetListName(listName);
			client.SetQuery(caml);
			// A pseudo column the WHERE gives by = is an input of the request, as ListQueryOperation sends it: the query (in place of the CAML built), the query options, the view.
			foreach (ColumnInfo pseudo in Array.FindAll(columns.W(), c => StringHelper.ToBool(c.GetExtraInfo("IsPseudoColumn"), false)))
			{
				SqlExpression given = select.GetCriteria() == null ? null : ColumnInfoProvider.G(select.GetCriteria(), pseudo.GetColumnName(), false);
				if (given == null) continue;
				string value = Convert.ToString(Evaluate(given, null, parameters), System.Globalization.CultureInfo.InvariantCulture);
				if (StringHelper.EqualsIgnoreCase(pseudo.GetColumnName(), "CAMLQuery")) client.SetQuery(value);
				else client.Config(pseudo.GetColumnName() + "=" + value);
			}
			int pageSize = connection.GetIntProperty("PageSize", 1000);
			if (pageSize > 0) client.Config("RowLimit=" + pageSize);
			List<BuilderState> rows = new List<BuilderState>();
			ColumnInfo[] infos = columns.W();
			// Each page goes on while the site gives a position to read on from; the pages' items
			// stand one after the other in the client.
			do
			{
				client.GetListItems();
				for (int i = rows.Count; i < reader.Count; i++)
				{
					BuilderState row = new BuilderState();
					foreach (ColumnInfo info in infos)
					{
						string value = client.FindMatchingValue(i, "ows_" + info.GetExtraInfo("internalcolumnname"));
						row.PutValue(info.GetColumnName(), StringHelper.IsNullOrEmpty(value) ? null : value);
					}
					rows.Add(row);
				}
			}
			while (!StringHelper.IsNullOrEmpty(client.GetNextPageToken()));
			return rows;
		}

		/// <summary>Takes the lists and the fields of a list the list service reads.</summary>
		private sealed class ListReader : IJsonBulkWriter
		{
			public readonly List<string[]> Lists = new List<string[]>();
			public readonly List<string[]> Fields = new List<string[]>();

			public void WriteBulk(string id, int serverTemplate, int baseType, string title, string description, string created, string modified, int itemCount, string defaultViewUrl)
			{
				Lists.Add(new[] { id, title, description, serverTemplate.ToString(), defaultViewUrl, itemCount.ToString(), created, modified });
			}

			public void WriteRowBulk(string type, string name, string displayName, bool required, string columnName)
			{
				Fields.Add(new[] { type, name, displayName, required ? "True" : "False" });
			}

			public void WriteBulkQuad(string name, string displayName, string type, string description) { }
			public void WriteBulkPair(string title, string url) { }
			public void WriteNumberedBulk(int code, string message) { }
			public void WriteRowSet(string name, string type, string value, string prefix, string suffix) { }
			public void WriteRowCounted(string name, string type, string value, string suffix, int count) { }
			public void WriteBulkFlagged(byte[] data, string name, string type, string value, bool[] flags) { }
			public void WriteBulkLabel(string label) { }
		}

		/// <summary>Counts the items the list item client reads.</summary>
		private sealed class ItemReader : IJsonStringWriter
		{
			public int Count;

			public void WriteString(string fileName) { }
			public void WriteTriple(int row, string id, string title, string created) { Count++; }
			public void WriteNumbered(int code, string message) { }
			public void WritePacked(byte[] data, string name, string type, string value, bool[] flags) { }
			public void WriteTail(string value) { }
		}
	}
}

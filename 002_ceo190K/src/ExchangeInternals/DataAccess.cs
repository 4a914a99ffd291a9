using System;
using System.Collections.Generic;
using System.Globalization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The bottom of the data access chain (ExchangeProviderConfig.m): runs each statement by the procedure ExchangeProviderConfig.I
	/// registers for it, on the data connection (ExchangeDataConnection.RunProcedure). SELECT, INSERT (ADD), UPDATE and
	/// DELETE on a table run the procedure of that name; INSERT and UPDATE on an attendee table
	/// (Calendar_RequiredAttendees, Calendar_OptionalAttendees) run INSERTUPDATEATTENDEES; EXEC runs
	/// the procedure registered under its name. The values of the WHERE's equalities joined by AND,
	/// of the columns an INSERT or UPDATE sets and of the EXEC's arguments are the procedure's inputs.
	/// A SELECT's rows come back with the table's columns (those the statement names), other
	/// statements with the rows they affected.
	/// </summary>
	internal class ProcedureDataAccess : ProxyIDataAccess {
		private const string Operations = "MELMETRO.EXCHANGEADOOPS.";
		private const string GraphOperations = "MELMETRO.OUTLOOKADOOPS.";

		public ProcedureDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		private ExchangeDataConnection Data {
			get { return (ExchangeDataConnection)connection; }
		}

		/// <summary>The options of the connection's schema (the ProviderOptionsExtensionClass, ExchangeSchemaOptions), else the provider's.</summary>
		public override DbOption GetDbOption() {
			Type extension = ExchangeProviderConfig.G.GetConfigAsObject(DbOptions.ProviderOptionsExtensionClass) as Type;
			DbOption options = extension == null ? null : ((ProviderOptionsExtension)Activator.CreateInstance(extension)).Options(connection);
			return options ?? ExchangeProviderConfig.G.Build();
		}
		public override TableInfo[] GetTables(string catalog, string schema, string table) { return connection.GetTables(catalog, schema, table); }
		public override TableInfo[] GetViews(string catalog, string schema, string view) { return connection.GetViews(catalog, schema, view); }
		public override ColumnInfo[] GetColumns(string catalog, string schema, string table) { return connection.GetColumns(catalog, schema, table); }
		public override SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return connection.GetProcedures(catalog, schema, procedure); }
		public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return connection.GetProcedureParameters(catalog, schema, procedure); }
		public override void TestConnection() { Data.RunProcedure(Procedure((Graph ? GraphOperations : Operations) + "TESTCONNECTION"), null, GraphInput()); }

		/// <summary>Whether the connection reads Microsoft Graph (Schema=MSGraph), whose statements run the OUTLOOKADOOPS procedures.</summary>
		private bool Graph {
			get { return AL.EqualsIgnoreCase(connection.GetConnectionProperty("schema"), "msgraph"); }
		}

		/// <summary>Whether SupportEnhancedSQL is on, so that the in-memory rest of a query (EnhancedDataAccess) applies what the request leaves out.</summary>
		private bool Enhanced {
			get { return AL.ParseBool(connection.GetConnectionProperty("supportenhancedsql"), true); }
		}

		/// <summary>The input of a Graph procedure: the Graph root as its url.</summary>
		private OperationItem GraphInput() {
			OperationItem values = new OperationItem();
			if (Graph) {
				values.ReplaceAttribute("url", GraphHelpers.GraphRoot(connection));
			}
			return values;
		}

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) {
			SqlParser parser = query.GetQuery();
			QueryStat stats = QueryStatLog.Y(Data.Id(), parser.GetOriginal());
			try {
				IResultSet result = Run(query, parser, parameters, behavior);
				stats.bgj = Math.Max(0, result.GetRowsAffected());
				return result;
			} finally {
				stats.F = false;
			}
		}

		private IResultSet Run(SQLQuery query, SqlParser parser, QueryParameterCollection parameters, int behavior) {
			// The metadata tables (sys_...) are answered by the metadata access.
			string target = parser.GetStatement() == null ? null : parser.GetStatement().GetTableName();
			if (!parser.IsStoredProcedure() && target != null && target.StartsWith("sys_", StringComparison.OrdinalIgnoreCase)) {
				return new MetadataDataAccess(connection).ExecuteQuery(query, parameters, behavior);
			}
			OperationItem values = GraphInput();
			if (parser.IsStoredProcedure()) {
				SqlExecStatement exec = parser.GetExec();
				if (exec.GetColumns() != null) {
					foreach (SqlColumn column in exec.GetColumns()) {
						if (!column.IsValueNull()) {
							values.ReplaceAttribute(column.GetColumnName().TrimStart('@'), column.EvaluateValue().GetValueAsString(""));
						}
					}
				}
				if (parameters != null) {
					foreach (QueryParameter p in parameters) {
						values.ReplaceAttribute(p.GetName().TrimStart('@'), p.GetValueAsString());
					}
				}
				OperationItem[] outputs = Data.RunProcedure(Procedure(Named(exec.GetSPName(), Graph)), parser, values);
				List<ColumnInfo> columns = new List<ColumnInfo>();
				foreach (OperationItem row in outputs) {
					foreach (string output in row.Names()) {
						if (!columns.Exists(c => StringHelpers.EqualsIgnoreCase(c.GetColumnName(), output))) {
							columns.Add(new ColumnInfo(output, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
						}
					}
				}
				return new ItemResultSet(columns.ToArray(), outputs, -1, Data.awu);
			}

			SqlStatement statement = parser.GetStatement();
			string table = statement.GetTableName();
			bool inputs = Enhanced && !Graph;
			ColumnInfo[] tableColumns = inputs || parser.GetSelect() != null ? connection.GetColumns(null, null, table) : null;
			if (inputs) {
				ColumnFinder.Refuse(statement.GetCriteria(), tableColumns);
			}
			Equalities(statement.GetCriteria(), values);
			if (parser.GetSelect() == null && statement.GetColumns() != null) {
				foreach (SqlColumn column in statement.GetColumns()) {
					if (!column.IsValueNull()) {
						values.ReplaceAttribute(column.GetColumnName(), column.EvaluateValue().GetValueAsString(""));
					}
				}
			}
			bool attendees = StringHelpers.EqualsIgnoreCase(table, "Calendar_RequiredAttendees") || StringHelpers.EqualsIgnoreCase(table, "Calendar_OptionalAttendees");
			string name;
			switch (parser.GetStatementType()) {
				case StatementType.SELECT: name = Graph ? "EXECUTESEARCH" : "SELECT"; break;
				case StatementType.INSERT: name = Graph ? "EXECUTEINSERT" : attendees ? "INSERTUPDATEATTENDEES" : "ADD"; break;
				case StatementType.UPDATE: name = Graph ? "EXECUTEUPDATE" : attendees ? "INSERTUPDATEATTENDEES" : "UPDATE"; break;
				case StatementType.DELETE: name = Graph ? "EXECUTEDELETE" : "DELETE"; break;
				default: throw new OperationException("", XI.u("The statement is not supported: {0}", parser.GetOriginal()));
			}
			OperationItem[] rows = Data.RunProcedure(Procedure((Graph ? GraphOperations : Operations) + name), parser, values);
			if (Graph && parser.GetSelect() != null) {
				// A page that names the next one (rows@next) is followed by a run for that page.
				List<OperationItem> all = new List<OperationItem>(rows);
				for (string next = Next(rows); !AL.IsNullOrEmpty(next); next = Next(rows)) {
					values.ReplaceAttribute("rows@next", next);
					rows = Data.RunProcedure(Procedure(GraphOperations + name), parser, values);
					all.AddRange(rows);
				}
				rows = all.ToArray();
			}
			if (parser.GetSelect() != null) {
				// With SupportEnhancedSQL, an input the WHERE gives under a name the table lacks (one of Inputs, as ColumnFinder leaves no other) is a
				// pseudo column, whose AND-ed conditions SqlMemoryQuery leaves to the request.
				List<ColumnInfo> columns = new List<ColumnInfo>(Selected(parser.GetSelect(), tableColumns));
				SharePointProvider.RequestParameters pseudo = new SharePointProvider.RequestParameters();
				pseudo.Add("ispseudocolumn", "true");
				foreach (string input in inputs ? values.Names() : new string[0]) {
					if (!Array.Exists(tableColumns, c => StringHelpers.EqualsIgnoreCase(c.GetColumnName(), input))) {
						columns.Add(new ColumnInfo(new ColumnInfo(input, ColumnInfo.DATA_TYPE_VARCHAR, 2000), pseudo));
					}
				}
				return new ItemResultSet(columns.ToArray(), rows, -1, Data.awu);
			}
			int affected = 0;
			foreach (OperationItem row in rows) {
				affected += AL.ParseInt(row.GetAttribute("@affectedrows"), 0);
			}
			return new ItemResultSet(new ColumnInfo[0], new OperationItem[0], affected, -1);
		}

		/// <summary>The token of the page after the given rows (their last row's rows@next), or null.</summary>
		private static string Next(OperationItem[] rows) {
			return rows.Length == 0 ? null : rows[rows.Length - 1].GetAttribute("rows@next");
		}

		/// <summary>The key a procedure's name is registered under (the key that ends in ".NAME"; of the schema's operations first).</summary>
		private static string Named(string procedure, bool graph) {
			string suffix = "." + procedure.ToUpperInvariant();
			string found = null;
			foreach (string key in ExchangeProviderConfig.I.Keys) {
				if (key.EndsWith(suffix, StringComparison.Ordinal)) {
					if (key.StartsWith(graph ? GraphOperations : Operations, StringComparison.Ordinal)) {
						return key;
					}
					found = found ?? key;
				}
			}
			if (found != null) {
				return found;
			}
			throw new OperationException("", XI.u("The stored procedure [{0}] does not exist.", procedure));
		}

		internal static IOperation Procedure(string key) {
			Type type = ExchangeProviderConfig.I.Get(key);
			if (type == null) {
				throw new OperationException("", XI.u("The operation [{0}] has not been mapped.", key));
			}
			return (IOperation)Activator.CreateInstance(type);
		}

		/// <summary>The columns of the select list (all for *), in its order.</summary>
		internal static ColumnInfo[] Selected(SqlQueryStatement select, ColumnInfo[] columns) {
			List<ColumnInfo> chosen = new List<ColumnInfo>();
			SqlCollection<SqlColumn> list = select.GetColumns();
			bool all = list == null || list.Size() == 0;
			if (!all) {
				foreach (SqlColumn c in list) {
					all |= c is SqlWildcardColumn;
				}
			}
			if (all) {
				return columns;
			}
			foreach (SqlColumn c in list) {
				foreach (ColumnInfo column in columns) {
					if (StringHelpers.EqualsIgnoreCase(column.GetColumnName(), c.GetColumnName())) {
						chosen.Add(column);
					}
				}
			}
			return chosen.ToArray();
		}

		/// <summary>The inputs of the EWS requests that a WHERE may give under a name the table lacks (the requests read them from their input).</summary>
		private static readonly string[] Inputs = { "ImpersonationUser", "ImpersonationType", "ItemChangeKey", "SharedMailboxEmail", "SendMeetingInvitations", "SendCancellationsMode", "DeleteType", "IncludeMimeContent" };

		/// <summary>Refuses a column of the WHERE that is neither the table's nor one of Inputs, as SqlMemoryQuery refuses an unknown column, but before any request.</summary>
		private sealed class ColumnFinder : SqlModifier {
			private ColumnInfo[] columns;

			public static void Refuse(SqlExpression criteria, ColumnInfo[] columns) {
				if (criteria != null) new ColumnFinder { columns = columns }.Visit(criteria);
			}

			protected override SqlColumn Visit(SqlColumn column) {
				if (column is SqlGeneralColumn && !Array.Exists(columns, c => StringHelpers.EqualsIgnoreCase(c.GetColumnName(), column.GetColumnName())) && !Array.Exists(Inputs, i => StringHelpers.EqualsIgnoreCase(i, column.GetColumnName()))) {
					throw new OperationException("", XI.u("The column {0} does not exist.", column.GetColumnName()));
				}
				return base.Visit(column);
			}
		}

		/// <summary>"column = value" and, with SupportEnhancedSQL, "column IN (values)" conditions joined by AND, as inputs under the column's name (an IN's values joined by commas).</summary>
		private void Equalities(SqlExpression expression, OperationItem values) {
			SqlCondition condition = expression as SqlCondition;
			if (condition != null) {
				if (condition.GetLogicOp() == SqlLogicalOperator.And) {
					Equalities(condition.GetLeft(), values);
					Equalities(condition.GetRight(), values);
				}
				return;
			}
			SqlCriteria criteria = expression as SqlCriteria;
			SqlExpressionList list = criteria == null ? null : criteria.GetRight() as SqlExpressionList;
			if (Enhanced && list != null && criteria.GetOperator() == ComparisonType.IN && criteria.GetLeft() is SqlGeneralColumn) {
				values.ReplaceAttribute(((SqlGeneralColumn)criteria.GetLeft()).GetColumnName(), string.Join(",", Array.ConvertAll(list.GetExprList(), v => v.Evaluate().GetValueAsString(null))));
			}
			if (criteria == null || criteria.GetOperator() != ComparisonType.EQUAL) {
				return;
			}
			SqlGeneralColumn column = criteria.GetLeft() as SqlGeneralColumn;
			SqlValueExpression value = criteria.GetRight() as SqlValueExpression;
			if (column != null && value != null) {
				values.ReplaceAttribute(column.GetColumnName(), value.Evaluate().GetValueAsString(null));
			}
		}
	}

	/// <summary>The layers above the bottom of the chain hand each call on to the layer below.</summary>
	internal class OP : ProxyIDataAccess {
		public OP(IDataConnection connection, IDataAccess next) : base(connection, next) { }
	}

	internal class HA : ProxyIDataAccess {
		public HA(IDataConnection connection, IDataAccess next) : base(connection, next) { }
	}

	/// <summary>
	/// The enhanced-SQL layer (SupportEnhancedSQL): a SELECT with a join, GROUP BY, HAVING,
	/// DISTINCT, an aggregate or a computed or aliased item, or on EWS with a WHERE (of which the
	/// FindItem restriction or calendar view carries only a part), runs in memory (the engine's
	/// SqlMemoryQuery) over each table read below as SELECT * (one table with its WHERE); an
	/// UPDATE or DELETE of an EWS item table (not Folders, nor the attendee tables) runs for each item
	/// such a SELECT gives, by its ItemId and the WHERE's AND-ed conditions on inputs (pseudo columns).
	/// Other statements go on as they are (the schema's query evaluation answers Partial also for
	/// statements the service runs whole, e.g. Graph's flattened columns, so it is not asked).
	/// </summary>
	internal class EnhancedDataAccess : ProxyIDataAccess {
		public EnhancedDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) {
			SqlParser parser = query.GetQuery();
			SqlStatement statement = parser.IsStoredProcedure() ? null : parser.GetStatement();
			bool ews = statement != null && statement.GetTableName() != null && !statement.GetTableName().StartsWith("sys_", StringComparison.OrdinalIgnoreCase) && !AL.EqualsIgnoreCase(connection.GetConnectionProperty("schema"), "msgraph");
			if (SqlMemoryQuery.IsEnhanced(query) || (ews && statement is SqlSelectStatement && statement.GetCriteria() != null)) {
				return new SqlMemoryQuery(next, true, false).ExecuteQuery(query, parameters, behavior);
			}
			if (!ews || (parser.GetStatementType() != StatementType.UPDATE && parser.GetStatementType() != StatementType.DELETE) || StringHelpers.EqualsIgnoreCase(statement.GetTableName(), "Calendar_RequiredAttendees") || StringHelpers.EqualsIgnoreCase(statement.GetTableName(), "Calendar_OptionalAttendees") || StringHelpers.EqualsIgnoreCase(statement.GetTableName(), "Folders")) {
				return base.ExecuteQuery(query, parameters, behavior);
			}
			SqlSelectStatement select = new SqlSelectStatement(statement.GetDialectProcessor());
			select.SetTable(statement.GetTable());
			select.GetColumns().Add(new SqlGeneralColumn("ItemId"));
			select.SetCriteria(statement.GetCriteria());
			IResultSet items = new SqlMemoryQuery(next, true, false).ExecuteQuery(new SQLQuery(new SqlParser(select), query.GetCommandType(), query.GetQueryId(), query.GetBatchId()), parameters, behavior);
			SqlConditionNode where = statement.GetCriteria();
			ColumnInfo[] columns = connection.GetColumns(null, null, statement.GetTableName());
			int affected = 0;
			try {
				while (items.Next()) {
					statement.SetCriteria((SqlConditionNode)Inputs(where, new SqlCriteria(new SqlGeneralColumn("ItemId"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, (string)items.GetValue(0))), columns));
					affected += base.ExecuteQuery(query, parameters, behavior).GetRowsAffected();
				}
			} finally {
				statement.SetCriteria(where);
			}
			return new ItemResultSet(new ColumnInfo[0], new OperationItem[0], affected, -1);
		}

		/// <summary>A condition AND-ed with the WHERE's AND-ed conditions on a name the table lacks (an input: ImpersonationUser, ItemChangeKey ...).</summary>
		private static SqlExpression Inputs(SqlExpression where, SqlExpression condition, ColumnInfo[] columns) {
			SqlCondition and = where as SqlCondition;
			if (and != null) {
				return and.GetLogicOp() == SqlLogicalOperator.And ? Inputs(and.GetRight(), Inputs(and.GetLeft(), condition, columns), columns) : condition;
			}
			SqlGeneralColumn column = where is SqlCriteria ? ((SqlCriteria)where).GetLeft() as SqlGeneralColumn : null;
			return column == null || Array.Exists(columns, c => StringHelpers.EqualsIgnoreCase(c.GetColumnName(), column.GetColumnName())) ? condition : new SqlCondition(condition, SqlLogicalOperator.And, where);
		}
	}

	/// <summary>
	/// The outermost layer (ExchangeProviderConfig.m): each parameter of the statement takes the value of the command's
	/// parameter of its name before a layer below reads the statement or sends a request; the
	/// metadata tables (sys_...) read the parameters themselves (MetadataDataAccess).
	/// </summary>
	internal class ParameterBindingDataAccess : ProxyIDataAccess {
		public ParameterBindingDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior) {
			SqlParser parser = query.GetQuery();
			string target = parser.GetStatement() == null ? null : parser.GetStatement().GetTableName();
			if (parser.IsStoredProcedure() || target == null || !target.StartsWith("sys_", StringComparison.OrdinalIgnoreCase)) {
				foreach (SqlValueExpression marker in parser.GetParameterList()) {
					QueryParameter p = parameters.Get(marker.GetParameterName());
					if (p == null) {
						throw new OperationException("", XI.u("Unable to bind the parameter: {0}.", marker.GetParameterName()));
					}
					marker.UpdateValue(new SqlValue(p.GetDataType(), p.GetOriginalValue()));
				}
			}
			return base.ExecuteQuery(query, parameters, behavior);
		}
	}

	/// <summary>
	/// The items a procedure published, read as a result: each column's value is the item's value
	/// under the column's name, as the column's type; at most limit rows (-1: all).
	/// </summary>
	internal sealed class ItemResultSet : IResultSet {
		private readonly ColumnInfo[] columns;
		private readonly OperationItem[] rows;
		private readonly int affected;
		private readonly int count;
		private int index = -1;

		public ItemResultSet(ColumnInfo[] columns, OperationItem[] rows, int affected, int limit) {
			this.columns = columns;
			this.rows = rows;
			this.affected = affected;
			count = limit >= 0 && limit < rows.Length ? limit : rows.Length;
		}

		public bool Previous() { if (index >= 0) index--; return index >= 0; }
		public bool Next() { if (index < count) index++; return index < count; }
		public bool Absolute(int row) { index = row; return index >= 0 && index < count; }
		public void Close() { index = count; }
		public ColumnInfo[] GetMetadata() { return columns; }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return affected; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
		public object GetValue(int colIndex) { return GetValue(colIndex, columns[colIndex].GetDataType()); }

		public object GetValue(int colIndex, int dataType) {
			OperationItem row = rows[index];
			string name = columns[colIndex].GetColumnName();
			if (!row.Has(name) || (row.GetAttribute(name).Length == 0 && dataType != ColumnInfo.DATA_TYPE_VARCHAR)) {
				return null;
			}
			string text = row.GetAttribute(name);
			switch (dataType) {
				case ColumnInfo.DATA_TYPE_BOOLEAN: return AL.ParseBool(text, false);
				case ColumnInfo.DATA_TYPE_INTEGER: return int.Parse(text, CultureInfo.InvariantCulture);
				case ColumnInfo.DATA_TYPE_DATE:
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
				default: return text;
			}
		}
	}
}

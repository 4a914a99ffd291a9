using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>
	/// The metadata questions the sys_ tables (FacebookMetadataAccess) ask of the data connection:
	/// the listings of the data-access chain as the part's lists, its options and the chain's head.
	/// </summary>
	internal partial class ConnectionSession
	{
		/// <summary>The catalogs (d).</summary>
		public CatalogInfo[] d() { return GetNext().GetCatalogs(); }

		/// <summary>The schemas of a catalog (M).</summary>
		public SchemaInfo[] M(string catalog) { return GetNext().GetSchemas(catalog); }

		/// <summary>The tables of the types given (none: any), sorted when the options say so (R).</summary>
		public TableInfoList R(string catalog, string schema, string table, string[] types, TableListOptions options)
		{
			TableInfoList tables = new TableInfoList();
			foreach (TableInfo info in GetTables(catalog, schema, table) ?? new TableInfo[0])
			{
				if (types != null && types.Length > 0 && Array.FindIndex(types, t => Strings.EqualsIgnoreCase(t, info.GetTableType())) < 0)
				{
					continue;
				}
				tables.Add(info);
			}
			if (options != null && options.s)
			{
				tables.W();
			}
			return tables;
		}

		/// <summary>The tables of the customized table types (h): listed as R lists them.</summary>
		public TableInfoList h(string catalog, string schema, string table, string[] types, TableListOptions options) { return R(catalog, schema, table, types, options); }

		/// <summary>The views (C).</summary>
		public TableInfoList C(string catalog, string schema, string view)
		{
			TableInfoList views = new TableInfoList();
			views.AddRange(GetViews(catalog, schema, view) ?? new TableInfo[0]);
			return views;
		}

		/// <summary>The tables and then the views (l).</summary>
		public TableInfoList l(string catalog, string schema, string table, bool reset)
		{
			TableInfoList list = R(catalog, schema, table, null, null);
			list.AddRange(C(catalog, schema, table));
			return list;
		}

		/// <summary>The indexes of a table (T).</summary>
		public IndexInfoList T(string catalog, string schema, string table)
		{
			IndexInfoList list = new IndexInfoList();
			list.AddRange(GetNext().GetIndexes(catalog, schema, table) ?? new IndexInfo[0]);
			return list;
		}

		/// <summary>The columns of a table as the column request asks them (u).</summary>
		public EvdeFen.Sql.ColumnInfo[] u(string catalog, string schema, string table, ColumnRequestOptions options) { return GetColumns(catalog, schema, table); }

		/// <summary>The foreign keys of a table (kind 1 imported, 2 exported), where a data access of the chain knows relations (b).</summary>
		public ForeignKeyInfo[] b(string catalog, string schema, string table, int kind)
		{
			for (IDataAccess access = GetNext(); access != null; access = access.GetNext())
			{
				IRelationalDataAccess relational = access as IRelationalDataAccess;
				if (relational != null)
				{
					return relational.GetForeignKeys(catalog, schema, table, kind);
				}
			}
			return new ForeignKeyInfo[0];
		}

		/// <summary>The procedures (k).</summary>
		public ProcedureInfoList k(string catalog, string schema, string procedure, bool reset)
		{
			ProcedureInfoList list = new ProcedureInfoList();
			list.AddRange(GetProcedures(catalog, schema, procedure) ?? new SpInfo[0]);
			return list;
		}

		/// <summary>The parameters of a procedure (W).</summary>
		public ProcedureParameterList W(string catalog, string schema, string procedure)
		{
			ProcedureParameterList list = new ProcedureParameterList();
			list.AddRange(GetProcedureParameters(catalog, schema, procedure) ?? new SpParameterInfo[0]);
			return list;
		}

		/// <summary>A text option of the connector, or the default (ts).</summary>
		public string ts(DbOptions option, string defaultValue) { return ConnectorConfiguration.optionBuilder.GetConfigAsString(option, defaultValue); }

		/// <summary>The connection the cache status (the replications) is kept at (sJ).</summary>
		public string sJ() { return GetConnectionProperty("CacheStatusConnection"); }
	}

	/// <summary>How tables are listed: catalogs and schemas expanded (c), a row limit (T), sorted by name (s).</summary>
	internal sealed class TableListOptions
	{
		public bool c;
		public bool T;
		public bool s;
	}

	/// <summary>How columns are listed: from the column listing (b), for the enhanced SQL (O), with pseudo columns (U), with the API call column (V).</summary>
	internal sealed class ColumnRequestOptions
	{
		public bool b;
		public bool O;
		public bool U;
		public bool V;
	}

	/// <summary>A column list that can tell whether the column at a place is a key (pL).</summary>
	internal interface PseudoColumnChecker
	{
		bool pL(int index);
	}

	/// <summary>
	/// A metadata listing: C keeps the entries whose field (SchemaName, TableName, ColumnName,
	/// ProcedureName, ProcedureType) fits a value, by LIKE pattern (mode 5) or, otherwise, equal
	/// without case.
	/// </summary>
	internal class MetadataList<T> : ResultList<T>
	{
		public void C(int mode, string pattern, string field)
		{
			RemoveAll(item => !MetadataFilter.Matches(MetadataFilter.FieldOf(item, field), mode, pattern));
		}
	}

	internal static class MetadataFilter
	{
		public static bool Matches(string value, int mode, string pattern)
		{
			if (mode == 5)
			{
				return value != null && LikeMatcher.E(value, Strings.vj(pattern));
			}
			return Strings.EqualsIgnoreCase(value, pattern);
		}

		/// <summary>A named field of a listing entry.</summary>
		public static string FieldOf(object item, string field)
		{
			TableInfo table = item as TableInfo;
			if (table != null)
			{
				return field == "SchemaName" ? table.GetSchemaName() : field == "TableName" ? table.GetTableName() : field == "TableType" ? table.GetTableType() : table.GetCatalogName();
			}
			IndexInfo index = item as IndexInfo;
			if (index != null)
			{
				return field == "SchemaName" ? index.GetSchemaName() : field == "TableName" ? index.GetTableName() : field == "ColumnName" ? index.GetColumnName() : index.GetCatalogName();
			}
			SpInfo procedure = item as SpInfo;
			if (procedure != null)
			{
				return field == "SchemaName" ? procedure.GetSchemaName() : field == "ProcedureType" ? procedure.GetProcedureType() : field == "ProcedureName" ? procedure.GetProcedureName() : procedure.GetCatalogName();
			}
			SpParameterInfo parameter = item as SpParameterInfo;
			if (parameter != null)
			{
				return field == "SchemaName" ? parameter.GetSchemaName() : field == "ProcedureName" ? parameter.GetProcedureName() : field == "ColumnName" ? parameter.GetParameterName() : parameter.GetCatalogName();
			}
			EvdeFen.Sql.ColumnInfo column = item as EvdeFen.Sql.ColumnInfo;
			if (column != null)
			{
				return field == "SchemaName" ? column.GetSchemaName() : field == "TableName" ? column.GetTableName() : field == "ColumnName" ? column.GetColumnName() : column.GetCatalogName();
			}
			return null;
		}
	}

	/// <summary>The indexes of a table: x counts, H gives one.</summary>
	internal sealed class IndexInfoList : MetadataList<IndexInfo>
	{
		public IndexInfo H(int index) { return this[index]; }
	}

	/// <summary>The procedures: x counts, V gives one.</summary>
	internal sealed class ProcedureInfoList : MetadataList<SpInfo>
	{
		public SpInfo V(int index) { return this[index]; }
	}

	/// <summary>The parameters of a procedure: x counts, G gives one.</summary>
	internal sealed class ProcedureParameterList : MetadataList<SpParameterInfo>
	{
		public SpParameterInfo G(int index) { return this[index]; }
	}

	/// <summary>
	/// Column helpers of the metadata tables: p makes a column of a metadata table, q one with extra
	/// information, b reads the PseudoColumns setting for a table (table=column pairs, * for any)
	/// and j tells whether a column is among its pairs.
	/// </summary>
	internal static partial class ColumnDefinitionFactory
	{
		public static EvdeFen.Sql.ColumnInfo p(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, IDictionary extra, bool isAutoIncrement)
		{
			return q(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, extra, isAutoIncrement, false, null, null);
		}

		public static EvdeFen.Sql.ColumnInfo q(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, IDictionary extra, bool isAutoIncrement,
			bool isDbGenerated, object source, IDictionary extraInfo)
		{
			EvdeFen.Sql.ColumnInfo column = new EvdeFen.Sql.ColumnInfo(ordinal, catalog, schema, table, name, W(typeName), 0, 0, Strings.xY(size, 0), 0,
				isDbGenerated, false, Strings.xj(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, null);
			Hashtable info = new Hashtable();
			foreach (IDictionary values in new IDictionary[] { extra, extraInfo })
			{
				if (values != null)
				{
					foreach (DictionaryEntry e in values)
					{
						info[e.Key] = e.Value;
					}
				}
			}
			return info.Count == 0 ? column : new EvdeFen.Sql.ColumnInfo(column, info);
		}

		public static List<string[]> b(string setting, string table)
		{
			List<string[]> pairs = new List<string[]>();
			if (Strings.IsNullOrEmpty(setting))
			{
				return pairs;
			}
			foreach (string item in setting.Split(','))
			{
				string pair = item.Trim();
				int eq = pair.IndexOf('=');
				if (eq <= 0)
				{
					continue;
				}
				string t = pair.Substring(0, eq).Trim();
				if (t == "*" || Strings.EqualsIgnoreCase(t, table))
				{
					pairs.Add(new string[] { t, pair.Substring(eq + 1).Trim() });
				}
			}
			return pairs;
		}

		public static bool j(List<string[]> pairs, string column)
		{
			foreach (string[] pair in pairs)
			{
				if (pair[1] == "*" || Strings.EqualsIgnoreCase(pair[1], column))
				{
					return true;
				}
			}
			return false;
		}
	}

	/// <summary>The type name of an engine data type (u).</summary>
	internal static class DataTypeNameMap
	{
		public static string u(int dataType) { return ColumnDefinitionFactory.N(dataType); }
	}

	/// <summary>Matches a value against a regular expression that Strings.vj made of a LIKE pattern, any case (E).</summary>
	internal static class LikeMatcher
	{
		public static bool E(string value, string regex)
		{
			return value != null && Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);
		}
	}

	/// <summary>The errors of the metadata tables: Create gives the provider error of an HTTP-like status.</summary>
	internal static class MetadataErrorFactory
	{
		public static FilterException Create(int status, string message)
		{
			return new FilterException(status.ToString(System.Globalization.CultureInfo.InvariantCulture), message);
		}
	}

	/// <summary>
	/// The criteria of a metadata query: RightSides gives the right sides of every criterion on a
	/// column, FirstRightSide the first (LIKE only when a pattern is asked), FindParameter the
	/// parameter a placeholder names.
	/// </summary>
	internal static class CriteriaResolver
	{
		public static SqlExpression[] RightSides(SqlConditionNode condition, string columnName)
		{
			List<SqlExpression> values = new List<SqlExpression>();
			Walk(condition, columnName, false, values, false);
			return condition == null ? null : values.ToArray();
		}

		public static SqlExpression FirstRightSide(SqlConditionNode condition, string columnName, bool likeOnly)
		{
			List<SqlExpression> values = new List<SqlExpression>();
			Walk(condition, columnName, likeOnly, values, true);
			return values.Count == 0 ? null : values[0];
		}

		private static void Walk(SqlExpression root, string columnName, bool likeOnly, List<SqlExpression> values, bool first)
		{
			Queue<SqlExpression> pending = new Queue<SqlExpression>();
			if (root != null)
			{
				pending.Enqueue(root);
			}
			while (pending.Count > 0)
			{
				SqlExpression expression = pending.Dequeue();
				SqlCriteria criteria = expression as SqlCriteria;
				if (criteria != null)
				{
					if (criteria.GetLeft() is SqlGeneralColumn && ((SqlColumn)criteria.GetLeft()).Equals(columnName) && (!likeOnly || criteria.GetOperator() == ComparisonType.LIKE))
					{
						values.Add(criteria.GetRight());
						if (first)
						{
							return;
						}
					}
				}
				else if (expression is SqlCondition)
				{
					pending.Enqueue(((SqlCondition)expression).GetLeft());
					pending.Enqueue(((SqlCondition)expression).GetRight());
				}
			}
		}

		/// <summary>The parameter of a name; a leading '@' on either side is ignored.</summary>
		public static QueryParameter FindParameter(QueryParameterCollection parameters, string name)
		{
			if (parameters == null || name == null)
			{
				return null;
			}
			for (int i = 0; i < parameters.Size(); i++)
			{
				QueryParameter parameter = parameters.Get(i);
				if (Strings.EqualsIgnoreCase(parameter.GetName().TrimStart('@'), name.TrimStart('@')))
				{
					return parameter;
				}
			}
			return null;
		}
	}

	/// <summary>
	/// The values of a row by the places a column map gives (name to place), as the sys_tablesviews
	/// rows are built.
	/// </summary>
	internal sealed class RowSourceOptions
	{
		private readonly NameValueTable map;
		private readonly ObjectList values;

		public RowSourceOptions(bool ignoreCase, NameValueTable map, ObjectList values, ObjectList extra)
		{
			this.map = map;
			this.values = values;
		}

		/// <summary>The row: each name of the map with the value at its place.</summary>
		public ResultRow ToRow()
		{
			ResultRow row = new ResultRow();
			foreach (KeyValuePair<string, object> entry in map)
			{
				int place = Convert.ToInt32(entry.Value, System.Globalization.CultureInfo.InvariantCulture);
				object value = place < values.Count ? values[place] : null;
				row.Set(entry.Key, value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			}
			return row;
		}
	}

	/// <summary>
	/// The status of a statement the connection runs (sys_querystats): its id (c), connection (T),
	/// SQL (s), whether it runs (g), when it started (y), the rows it touched (j).
	/// </summary>
	internal sealed class ReplicateStatus
	{
		public string c;
		public string T;
		public string s;
		public bool g;
		public ProviderDateTime y;
		public int j;
	}

	/// <summary>
	/// The statements a connection runs, while they run (q lists them by connection id and id; an
	/// empty one matches all).
	/// </summary>
	internal static class ReplicateStatusReader
	{
		private static readonly List<ReplicateStatus> running = new List<ReplicateStatus>();

		public static ReplicateStatus[] q(string connectionId, string id)
		{
			lock (running)
			{
				return running.FindAll(s => (Strings.IsNullOrEmpty(connectionId) || Strings.EqualsIgnoreCase(s.T, connectionId)) && (Strings.IsNullOrEmpty(id) || Strings.EqualsIgnoreCase(s.c, id))).ToArray();
			}
		}
	}

	/// <summary>
	/// The replications logged for a connection (sys_syncstatus), one after another (b moves to the
	/// next): its id (LL), query (G), source (F), destination (V), other settings (Lb), last
	/// modification (H) and run (q), the rows it touched (T), its info (N) and status (W). C
	/// narrows them to one REPLICATE statement.
	/// </summary>
	internal sealed class ReplicateInfo
	{
		private readonly List<string[]> entries = new List<string[]>();
		private SqlReplicateStatement statement;
		private int index = -1;
		private string[] current;

		/// <summary>
		/// The replications of a connection, as the status table of its cache database
		/// (EVDEFEN_SYNC_STATUS, at the status connection given) holds them. The replication code
		/// that writes and reads that table (MS-Replication.cs) is not built, so there are none.
		/// </summary>
		public static ReplicateInfo d(ConnectionSession connection, string statusConnection)
		{
			return new ReplicateInfo();
		}

		public void C(SqlReplicateStatement statement)
		{
			this.statement = statement;
		}

		public bool b()
		{
			while (++index < entries.Count)
			{
				current = entries[index];
				if (statement == null || Strings.EqualsIgnoreCase(Field(1), statement.ToString()))
				{
					return true;
				}
			}
			current = null;
			return false;
		}

		private string Field(int place)
		{
			return current != null && place < current.Length && current[place].Length > 0 ? current[place] : null;
		}

		private ProviderDateTime Time(int place)
		{
			string text = Field(place);
			return text == null ? null : ProviderDateTime.N(text, false, true);
		}

		public string LL() { return Field(0); }
		public string G() { return Field(1); }
		public string F() { return Field(2); }
		public string V() { return Field(3); }
		public string Lb() { return Field(4); }
		public ProviderDateTime H() { return Time(5); }
		public ProviderDateTime q() { return Time(6); }
		public int T() { return Strings.xY(Field(7), 0); }
		public string N() { return Field(8); }
		public string W() { return Field(9); }
	}

	/// <summary>The count (H) and the item at a place (RK) of the engine's lists, as the part's own lists give them.</summary>
	internal static class EngineListExtensions
	{
		public static int H<T>(this ODataProvider.ValueList<T> list) { return list.Count; }
		public static T RK<T>(this ODataProvider.ValueList<T> list, int index) { return list[index]; }
	}

	internal static partial class Strings
	{
		/// <summary>
		/// Whether a LIKE pattern holds a wildcard ('%' or '_' not escaped by a backslash) (pD);
		/// otherwise the literal it stands for is written to the text given, replacing what it held.
		/// </summary>
		public static bool pD(string pattern, TextBuilder literal)
		{
			if (literal != null)
			{
				literal.Clear();
			}
			if (pattern == null)
			{
				return false;
			}
			for (int i = 0; i < pattern.Length; i++)
			{
				char c = pattern[i];
				if (c == '\\' && i + 1 < pattern.Length)
				{
					i++;
					c = pattern[i];
				}
				else if (c == '%' || c == '_')
				{
					if (literal != null)
					{
						literal.Clear();
					}
					return true;
				}
				if (literal != null)
				{
					literal.Append(c);
				}
			}
			return false;
		}

		/// <summary>The regular expression of a LIKE pattern (vj): '%' any text, '_' one character, a backslash escapes.</summary>
		public static string vj(string pattern)
		{
			StringBuilder regex = new StringBuilder("^");
			for (int i = 0; i < (pattern ?? "").Length; i++)
			{
				char c = pattern[i];
				if (c == '\\' && i + 1 < pattern.Length)
				{
					regex.Append(Regex.Escape(pattern[++i].ToString()));
				}
				else
				{
					regex.Append(c == '%' ? ".*" : c == '_' ? "." : Regex.Escape(c.ToString()));
				}
			}
			return regex.Append('$').ToString();
		}
	}
}

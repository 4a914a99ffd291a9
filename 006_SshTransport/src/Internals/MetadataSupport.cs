using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The metadata questions the metadata tables (MySqlMetadataAccess) ask the connection: the
	/// lists of its data-access chain as the part's lists, the provider's options and keywords, and
	/// its log.
	/// </summary>
	internal abstract partial class DataConnectionHandle
	{
		/// <summary>The data-type extension the options name (DataTypeExtensionClass), if any.</summary>
		public IDataTypeExtension CreateDataTypeExtension()
		{
			Type type = GetDbOption(DbOptions.DataTypeExtensionClass) as Type;
			return type == null ? null : (IDataTypeExtension)Activator.CreateInstance(type);
		}

		public DbOption BuildOptions() { return MySqlProviderConfig.OptionBuilder.Build(); }
		public bool GetConfigAsBoolean(DbOptions option, bool defaultValue) { return MySqlProviderConfig.OptionBuilder.GetConfigAsBoolean(option, defaultValue); }
		public string GetConfigAsString(DbOptions option, string defaultValue) { return MySqlProviderConfig.OptionBuilder.GetConfigAsString(option, defaultValue); }
		public string GetConfigAsString(DbOptions option) { return MySqlProviderConfig.OptionBuilder.GetConfigAsString(option); }
		public object GetConfigAsObject(DbOptions option) { return MySqlProviderConfig.OptionBuilder.GetConfigAsObject(option); }

		/// <summary>Whether the provider's SQL keywords (ProviderConfig.GetKeywords) name a capability.</summary>
		public bool HasKeyword(string capability)
		{
			foreach (string keyword in SecurityHelpers.Split(ProviderConfig.GetKeywords(), ','))
			{
				if (PathHelpers.EqualsIgnoreCase(keyword.Trim(), capability)) return true;
			}
			return false;
		}

		/// <summary>A boolean connection property.</summary>
		public bool GetBooleanProperty(string name, bool defaultValue) { return SecurityHelpers.ParseBool(GetConnectionProperty(name), defaultValue); }

		/// <summary>Writes an error of the metadata tables to the connection's log.</summary>
		public void LogError(string message, int level)
		{
			if (logSink != null) logSink.Write(level, message);
		}

		public IDataAccess GetDataAccess() { return access; }
		public CatalogInfo[] ListCatalogs() { return GetAccess().GetCatalogs(); }
		public SchemaInfo[] ListSchemas(string catalog) { return GetAccess().GetSchemas(catalog); }

		/// <summary>The tables of the types given (none: every type), sorted by name when the options say so.</summary>
		public TableSet ListTables(string catalog, string schema, string table, string[] types, TableQueryOptions options)
		{
			TableSet tables = new TableSet();
			foreach (TableInfo info in Named(GetAccess().GetTables(catalog, schema, table), table))
			{
				if (types != null && types.Length > 0 && Array.FindIndex(types, delegate(string type) { return PathHelpers.EqualsIgnoreCase(type, info.GetTableType()); }) < 0) continue;
				tables.Add(info);
			}
			if (options != null && options.K) tables.SortByName();
			return tables;
		}

		/// <summary>The tables of customized types: the provider names none of its own, so the tables of the types given.</summary>
		public TableSet ListCustomTables(string catalog, string schema, string table, string[] types, TableQueryOptions options) { return ListTables(catalog, schema, table, types, options); }

		public TableSet ListViews(string catalog, string schema, string view) { return new TableSet(Named(GetAccess().GetViews(catalog, schema, view), view)); }

		/// <summary>The tables of the name given (the data access lists every table of the database).</summary>
		private static TableInfo[] Named(TableInfo[] tables, string name) { return Named(tables, name, delegate(TableInfo info) { return info.GetTableName(); }); }

		/// <summary>The items of the name given (the data access lists every table or procedure of the database).</summary>
		private static T[] Named<T>(T[] items, string name, Func<T, string> nameOf)
		{
			return name == null ? items : Array.FindAll(items, delegate(T info) { return PathHelpers.EqualsIgnoreCase(nameOf(info), name); });
		}

		/// <summary>The tables and then the views.</summary>
		public TableSet ListTablesAndViews(string catalog, string schema, string table, bool reserved)
		{
			TableSet tables = new TableSet(Named(GetAccess().GetTables(catalog, schema, table), table));
			tables.AddRange(Named(GetAccess().GetViews(catalog, schema, table), table));
			return tables;
		}

		public IndexInfoSet ListIndexes(string catalog, string schema, string table) { return new IndexInfoSet(GetAccess().GetIndexes(catalog, schema, table)); }
		public ColumnInfoSet ListColumnSet(string catalog, string schema, string table) { return new ColumnInfoSet(ListColumns(catalog, schema, table, null)); }

		public ColumnInfo[] ListColumns(string catalog, string schema, string table, ColumnRequestOptions options)
		{
			if (table != null) return GetAccess().GetColumns(catalog, schema, table);
			// The columns of every table and view (the data access reads one table's columns).
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (TableInfo info in ListTablesAndViews(catalog, schema, null, false)) columns.AddRange(GetAccess().GetColumns(catalog, schema, info.GetTableName()));
			return columns.ToArray();
		}
		public ProcedureSet ListProcedures(string catalog, string schema, string procedure, bool reserved) { return new ProcedureSet(Named(GetAccess().GetProcedures(catalog, schema, procedure), procedure, delegate(SpInfo info) { return info.GetProcedureName(); })); }

		public ParameterCollection ListProcedureParameters(string catalog, string schema, string procedure)
		{
			ParameterCollection parameters = new ParameterCollection();
			// The parameters of the procedures of the name given (none: of every procedure).
			foreach (SpInfo info in ListProcedures(catalog, schema, procedure, false)) parameters.AddRange(GetAccess().GetProcedureParameters(catalog, schema, info.GetProcedureName()));
			return parameters;
		}

		/// <summary>The foreign keys of a table (kind 1 imported, 2 exported), from the first link of the chain that knows relations.</summary>
		public ForeignKeyInfo[] ListForeignKeys(string catalog, string schema, string table, int kind)
		{
			for (IDataAccess link = GetAccess(); link != null; link = link.GetNext())
			{
				IRelationalDataAccess relational = link as IRelationalDataAccess;
				if (relational != null) return relational.GetForeignKeys(catalog, schema, table, kind);
			}
			return new ForeignKeyInfo[0];
		}

		/// <summary>The last batch of INSERT, UPDATE or DELETE (sys_identity): the provider keeps none.</summary>
		public TransactionBatch GetLastBatch() { return null; }

		public ExecutionInfoReader GetExecutionInfo() { return new ExecutionInfoReader(); }

		/// <summary>The handle the replication status is read under.</summary>
		public object GetReplicationHandle() { return settingValue; }
	}

	/// <summary>How tables are listed: p catalogs and schemas expanded, g a row limit, K sorted by name.</summary>
	internal sealed class TableQueryOptions
	{
		public bool p;
		public bool g;
		public bool K;
	}

	/// <summary>How columns are listed: J, E, X (the column listing's own flags), u with the API call column.</summary>
	internal sealed class ColumnRequestOptions
	{
		public bool J;
		public bool E;
		public bool X;
		public bool u;
	}

	/// <summary>Marks the key columns of a column set (m: is the column at the index a key).</summary>
	internal interface ColumnFilter
	{
		bool m(int index);
	}

	/// <summary>Keeps the items of a list whose field matches a LIKE pattern ('%' any text, '_' one character, '\' escapes).</summary>
	internal static class LikeFilter
	{
		public static void Apply<T>(List<T> items, string pattern, Func<T, string> field)
		{
			if (pattern == null) return;
			string regex = SecurityHelpers.LikeToRegex(pattern);
			items.RemoveAll(delegate(T item) { return !LikeMatcher.i(field(item), regex); });
		}
	}

	/// <summary>Tables of a metadata list.</summary>
	internal sealed class TableSet : List<TableInfo>
	{
		public TableSet() { }
		public TableSet(TableInfo[] items) { if (items != null) AddRange(items); }

		public int GetCount() { return Count; }
		public TableInfo GetAt(int index) { return this[index]; }
		public void SortByName() { Sort(delegate(TableInfo a, TableInfo b) { return string.Compare(a.GetTableName(), b.GetTableName(), StringComparison.OrdinalIgnoreCase); }); }
		public void FilterLike(int kind, string pattern, string field) { LikeFilter.Apply(this, pattern, delegate(TableInfo t) { return field == "SchemaName" ? t.GetSchemaName() : t.GetTableName(); }); }
	}

	/// <summary>Indexes of a metadata list.</summary>
	internal sealed class IndexInfoSet : List<IndexInfo>
	{
		public IndexInfoSet(IndexInfo[] items) { if (items != null) AddRange(items); }

		public int GetCount() { return Count; }
		public IndexInfo GetAt(int index) { return this[index]; }
		public void FilterLike(int kind, string pattern, string field) { LikeFilter.Apply(this, pattern, delegate(IndexInfo i) { return field == "SchemaName" ? i.GetSchemaName() : i.GetTableName(); }); }
	}

	/// <summary>Procedures of a metadata list.</summary>
	internal sealed class ProcedureSet : List<SpInfo>
	{
		public ProcedureSet(SpInfo[] items) { if (items != null) AddRange(items); }

		public int GetCount() { return Count; }
		public SpInfo GetAt(int index) { return this[index]; }
		public void FilterLike(int kind, string pattern, string field) { LikeFilter.Apply(this, pattern, delegate(SpInfo p) { return field == "SchemaName" ? p.GetSchemaName() : field == "ProcedureType" ? p.GetProcedureType() : p.GetProcedureName(); }); }
	}

	/// <summary>The procedure parameters of a metadata list.</summary>
	internal sealed partial class ParameterCollection
	{
		public int GetCount() { return Count; }
		public SpParameterInfo GetAt(int index) { return this[index]; }
		public void FilterLike(int kind, string pattern, string field) { LikeFilter.Apply(this, pattern, delegate(SpParameterInfo p) { return field == "SchemaName" ? p.GetSchemaName() : field == "ProcedureName" ? p.GetProcedureName() : p.GetParameterName(); }); }
	}

	/// <summary>The last batch of a connection (sys_identity): its table, its result rows, its id, its statement.</summary>
	internal sealed class TransactionBatch
	{
		private readonly SqlTable table;
		private readonly ParameterCollection<MetadataRow> results;
		private readonly string batchId;
		private readonly SqlParser query;

		public TransactionBatch(SqlTable table, ParameterCollection<MetadataRow> results, string batchId, SqlParser query)
		{
			this.table = table;
			this.results = results;
			this.batchId = batchId;
			this.query = query;
		}

		public SqlTable GetTable() { return table; }
		public ParameterCollection<MetadataRow> GetResults() { return results; }
		public string GetBatchId() { return batchId; }
		public SqlParser GetQuery() { return query; }
	}

	/// <summary>Results the connection kept of its last run (by name): the provider keeps none.</summary>
	internal sealed class ExecutionInfoReader
	{
		public IResultSet GetResult(string name) { throw new InvalidOperationException("The connection keeps no " + name + "."); }
	}

	/// <summary>A query a connection runs or ran (sys_querystats): O id, u connection, bci SQL, bcj running, D start, I affected rows.</summary>
	internal sealed class QueryStatEntry
	{
		public string O;
		public string u;
		public string bci;
		public bool bcj;
		public DateTimeHelper D;
		public long I;
	}

	/// <summary>The queries connections run (sys_querystats): the provider keeps no statistics of its queries, so there is none to report.</summary>
	internal static class QueryStatSource
	{
		public static QueryStatEntry[] GetEntries(string connectionId, string id) { return new QueryStatEntry[0]; }
	}

	/// <summary>The REPLICATE jobs of a connection (sys_syncstatus): the provider runs no replication, so there is no job to report.</summary>
	internal sealed class ReplicateStatus
	{
		private ReplicateStatus() { }

		public static ReplicateStatus Read(DataConnectionHandle connection, object handle) { return new ReplicateStatus(); }
		public void O(SqlReplicateStatement replicate) { }
		public bool w() { return false; }
		public string j() { return null; }
		public string q() { return null; }
		public string S() { return null; }
		public string D() { return null; }
		public string m() { return null; }
		public DateTimeHelper G() { return null; }
		public DateTimeHelper f() { return null; }
		public long c() { return 0; }
		public string O() { return null; }
		public string r() { return null; }
	}

	/// <summary>Makes a row of a metadata table.</summary>
	internal static class RowFactory
	{
		public static MetadataRow Create() { return new MetadataRow(); }
	}

	/// <summary>The values of a row by place, with the map from lower-case column name to place.</summary>
	internal sealed class RowValueSet
	{
		public readonly NameMap Map;
		public readonly ObjectList2 Values;

		public RowValueSet(bool ignoreCase, NameMap map, ObjectList2 values, ObjectList2 extra)
		{
			Map = map;
			Values = values;
		}
	}

	/// <summary>The values of a row under a name prefix.</summary>
	internal sealed class MetadataRowSource
	{
		public readonly string Prefix;
		public readonly RowValueSet Values;

		public MetadataRowSource(string prefix, RowValueSet values)
		{
			Prefix = prefix;
			Values = values;
		}
	}

	/// <summary>A row of a metadata table made from values by place (sys_tablesviews).</summary>
	internal sealed class RowProxy : MetadataRow
	{
		public RowProxy(MetadataRowSource source, bool readOnly)
		{
			foreach (System.Collections.DictionaryEntry entry in source.Values.Map)
			{
				int place = Convert.ToInt32(entry.Value, CultureInfo.InvariantCulture);
				if (place < source.Values.Values.Count) SetValue(source.Prefix + entry.Key, source.Values.Values[place]);
			}
		}
	}

	/// <summary>The metadata tables answer a whole query themselves: the evaluation is complete.</summary>
	internal sealed class MetadataQueryEvaluation : QueryEvaluationResult
	{
		public MetadataQueryEvaluation(SQLQuery query) : base(query) { }
	}

	/// <summary>Makes the metadata tables' errors (c: a status and a message).</summary>
	internal static class ErrorFactory
	{
		public static Exception c(int status, string message) { return new SerializationException(status.ToString(CultureInfo.InvariantCulture), message); }
	}

	/// <summary>Whether a command runs for its columns only (CommandBehavior.SchemaOnly).</summary>
	internal static class QueryFlags
	{
		public static bool i(int flags) { return (flags & (int)System.Data.CommandBehavior.SchemaOnly) != 0; }
	}

	/// <summary>Matches a value against a pattern that SecurityHelpers.mC made, any case.</summary>
	internal static class LikeMatcher
	{
		public static bool i(string value, string regex) { return value != null && Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline); }
	}

	/// <summary>The type name of an engine data type.</summary>
	internal static class DataTypeNames
	{
		public static string b(int dataType)
		{
			switch (dataType)
			{
				case ColumnInfo.DATA_TYPE_BINARY: return "binary";
				case ColumnInfo.DATA_TYPE_BOOLEAN: return "bool";
				case ColumnInfo.DATA_TYPE_DATE: return "date";
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return "datetime";
				case ColumnInfo.DATA_TYPE_DECIMAL: return "decimal";
				case ColumnInfo.DATA_TYPE_DOUBLE: return "double";
				case ColumnInfo.DATA_TYPE_FLOAT: return "float";
				case ColumnInfo.DATA_TYPE_TINYINT: return "tinyint";
				case ColumnInfo.DATA_TYPE_SMALLINT: return "smallint";
				case ColumnInfo.DATA_TYPE_INTEGER: return "int";
				case ColumnInfo.DATA_TYPE_BIGINT: return "long";
				case ColumnInfo.DATA_TYPE_TIME: return "time";
				case ColumnInfo.DATA_TYPE_OBJECT: return "object";
				default: return "varchar";
			}
		}
	}

	/// <summary>
	/// The columns of the metadata tables: Create makes one from its description (catalog, schema,
	/// table, name, size, ordinal, type name, key, nullable, hidden, description, reference,
	/// default, read-only, extra, auto-increment), CreateWithExtraInfo one with extra information;
	/// GetPseudoColumns reads the PseudoColumns setting ("table=column,...") for a table and
	/// NamesColumn tells whether it names a column.
	/// </summary>
	internal static class ColumnDefinitionFactory
	{
		public static ColumnInfo Create(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, global::SharePointProvider.RequestParameters extra, bool isAutoIncrement)
		{
			return new ColumnInfo(ordinal, null, catalog, schema, table, table, name, name, DataType(typeName), SecurityHelpers.ParseInt(size, 0), 0, 0, typeName,
				false, false, SecurityHelpers.ParseBool(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extra);
		}

		public static ColumnInfo CreateWithExtraInfo(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
			bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, global::SharePointProvider.RequestParameters extra, bool isAutoIncrement,
			bool isDbGenerated, object source, NameMap extraInfo)
		{
			global::SharePointProvider.RequestParameters values = new global::SharePointProvider.RequestParameters();
			if (extraInfo != null) foreach (System.Collections.DictionaryEntry entry in extraInfo) values.Add((string)entry.Key, entry.Value);
			return Create(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, values, isAutoIncrement);
		}

		private static int DataType(string typeName)
		{
			switch ((typeName ?? "").ToLowerInvariant())
			{
				case "boolean": case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
				case "int": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
				case "long": case "bigint": return ColumnInfo.DATA_TYPE_BIGINT;
				case "datetime": case "timestamp": return ColumnInfo.DATA_TYPE_TIMESTAMP;
				case "date": return ColumnInfo.DATA_TYPE_DATE;
				case "decimal": return ColumnInfo.DATA_TYPE_DECIMAL;
				case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
				default: return ColumnInfo.DATA_TYPE_VARCHAR;
			}
		}

		public static ParameterCollection<string> GetPseudoColumns(string setting, string table)
		{
			ParameterCollection<string> columns = new ParameterCollection<string>();
			if (SecurityHelpers.IsNullOrEmpty(setting)) return columns;
			foreach (string item in setting.Split(','))
			{
				int eq = item.IndexOf('=');
				if (eq <= 0) continue;
				string name = item.Substring(0, eq).Trim();
				if (name == "*" || PathHelpers.EqualsIgnoreCase(name, table)) columns.Add(item.Substring(eq + 1).Trim());
			}
			return columns;
		}

		public static bool NamesColumn(ParameterCollection<string> columns, string column)
		{
			foreach (string name in columns) if (name == "*" || PathHelpers.EqualsIgnoreCase(name, column)) return true;
			return false;
		}
	}

	/// <summary>The statement's criteria as the metadata tables read them: P the values given for a column, O the first, j a parameter by name.</summary>
	internal static class ParameterResolver
	{
		private static IEnumerable<SqlCriteria> Criteria(SqlConditionNode condition)
		{
			List<SqlExpression> pending = new List<SqlExpression>();
			if (condition != null) pending.Add(condition);
			while (pending.Count > 0)
			{
				SqlExpression expression = pending[0];
				pending.RemoveAt(0);
				if (expression is SqlCriteria) yield return (SqlCriteria)expression;
				else if (expression is SqlCondition)
				{
					pending.Add(((SqlCondition)expression).GetLeft());
					pending.Add(((SqlCondition)expression).GetRight());
				}
			}
		}

		private static bool Names(SqlCriteria criteria, string column) { return criteria.GetLeft() is SqlGeneralColumn && ((SqlColumn)criteria.GetLeft()).Equals(column); }

		/// <summary>Every right side compared with the column (null without a condition).</summary>
		public static SqlExpression[] P(SqlConditionNode condition, string column)
		{
			if (condition == null) return null;
			List<SqlExpression> values = new List<SqlExpression>();
			foreach (SqlCriteria criteria in Criteria(condition)) if (Names(criteria, column)) values.Add(criteria.GetRight());
			return values.ToArray();
		}

		/// <summary>The first right side compared with the column; with likeOnly, the first LIKE one.</summary>
		public static SqlExpression O(SqlConditionNode condition, string column, bool likeOnly)
		{
			foreach (SqlCriteria criteria in Criteria(condition))
			{
				if (Names(criteria, column) && (!likeOnly || criteria.GetOperator() == ComparisonType.LIKE)) return criteria.GetRight();
			}
			return null;
		}

		/// <summary>A parameter by name; a leading '@' on either side is ignored.</summary>
		public static QueryParameter j(QueryParameterCollection parameters, string name)
		{
			if (parameters == null || name == null) return null;
			string wanted = name.TrimStart('@');
			for (int i = 0; i < parameters.Size(); i++)
			{
				QueryParameter parameter = parameters.Get(i);
				if (parameter != null && PathHelpers.EqualsIgnoreCase(parameter.GetName().TrimStart('@'), wanted)) return parameter;
			}
			return null;
		}
	}

	/// <summary>The columns a metadata query may name: X takes the columns of its table (by lower-case table name), R gives one.</summary>
	internal sealed class CriteriaTranslator
	{
		private MultiValueMap<string, ColumnInfoSet> tables = new MultiValueMap<string, ColumnInfoSet>();

		public CriteriaTranslator(IDataConnection connection) { }

		public void X(SqlParser query, MultiValueMap<string, ColumnInfoSet> mapping) { tables = mapping; }

		/// <summary>A column of the table (the only table when none is named); an unknown column is an error.</summary>
		public ColumnInfo R(string table, string column)
		{
			ColumnInfoSet columns = table == null ? null : tables.Get(table.ToLower());
			if (columns == null) foreach (ColumnInfoSet c in tables.Values) { columns = c; break; }
			if (columns == null) return null;
			int index = columns.IndexOfColumn(column, null);
			if (index < 0) throw ErrorFactory.c(400, "The column [" + column + "] does not exist in the table [" + table + "].");
			return columns[index];
		}
	}

	/// <summary>Walks a metadata query: each plain column it names must be a column of its table.</summary>
	internal sealed class ColumnReferenceVisitor : ISqlQueryVisitor
	{
		private readonly CriteriaTranslator columns;
		private readonly string table;

		public ColumnReferenceVisitor(IDataConnection connection, CriteriaTranslator columns, string catalog, string schema, string table, MultiValueMap<string, ColumnInfoSet> mapping)
		{
			this.columns = columns;
			this.table = table;
		}

		public void Visit(EvdeFen.Sql.SqlStatement statement) { }
		public void Visit(SqlTable t) { }
		public void Visit(SqlConditionNode condition) { }

		public void Visit(SqlColumn column)
		{
			if (column is SqlGeneralColumn && !(column is SqlWildcardColumn)) columns.R(table, column.GetColumnName());
		}
	}

	/// <summary>How a metadata result reads its rows (no caller gives one).</summary>
	internal sealed class ResultSetContext
	{
	}

	/// <summary>
	/// The rows of a metadata table as a result: the columns are the table's (all for *, else the
	/// ones the query names, in its order), and a value is read as its column's type.
	/// </summary>
	internal sealed class ResultSetWrapper : ResultSetBase
	{
		private readonly ColumnInfo[] columns;

		public ResultSetWrapper(ParameterCollection<MetadataRow> rows, EvdeFen.Sql.SqlStatement statement, DataConnectionHandle connection, ResultSetContext context) : base(rows, -1)
		{
			SqlQueryStatement select = (SqlQueryStatement)statement;
			ColumnInfoSet all = new ColumnInfoSet(new MySqlMetadataAccess(connection).GetColumns(null, null, select.GetTableName()));
			bool every = select.GetColumns() == null || select.GetColumns().Size() == 0;
			if (!every) foreach (SqlColumn c in select.GetColumns()) if (c is SqlWildcardColumn) every = true;
			if (every)
			{
				columns = all.ToArray();
				return;
			}
			List<ColumnInfo> chosen = new List<ColumnInfo>();
			foreach (SqlColumn c in select.GetColumns()) chosen.Add(all[all.IndexOfColumn(c.GetColumnName(), null)]);
			columns = chosen.ToArray();
		}

		protected override ColumnInfo[] GetColumns() { return columns; }

		protected override object ToColumnType(object value, ColumnInfo column)
		{
			string text = value as string;
			if (text == null) return value;
			switch (column.GetDataType())
			{
				case ColumnInfo.DATA_TYPE_BOOLEAN: return SecurityHelpers.ParseBool(text, false);
				case ColumnInfo.DATA_TYPE_INTEGER: return SecurityHelpers.ParseInt(text, 0);
				case ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, CultureInfo.InvariantCulture);
				default: return text;
			}
		}
	}

	/// <summary>The layer of a chain that runs SQL on the database itself (MySqlDataAccess): the enhanced SQL of sys_sqlinfo.</summary>
	internal interface NativeDataAccess
	{
	}
}

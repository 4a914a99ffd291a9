using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The metadata questions of the data connection that the metadata tables ask
	/// (MetadataDataAccess): the lists of the data-access chain as the part's lists, the options of
	/// the connector, the connection's key columns, its last write and its log.
	/// </summary>
	internal abstract partial class ConnectionHandle : IConnectionHost {
		private BatchInfo lastBatch;

		public DbOption GetPoemOption() { return ConnectorConfiguration.optionBuilder.Build(); }
		public IDataTypeExtension GetDataTypeExtension() {
			Type type = GetDbOption(DbOptions.DataTypeExtensionClass) as Type;
			return type == null ? null : (IDataTypeExtension)Activator.CreateInstance(type);
		}

		public bool GetConfigAsBoolean(DbOptions option, bool defaultValue) { return ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(option, defaultValue); }
		public string GetConfigAsString(DbOptions option) { return ConnectorConfiguration.optionBuilder.GetConfigAsString(option); }
		public string GetConfigAsString(DbOptions option, string defaultValue) { return ConnectorConfiguration.optionBuilder.GetConfigAsString(option, defaultValue); }
		public object GetConfigAsObject(DbOptions option) { return ConnectorConfiguration.optionBuilder.GetConfigAsObject(option); }
		public bool BoolConfig(string name, bool defaultValue) { return xx(name, defaultValue); }

		/// <summary>Whether the provider supports an operation (ProviderSettings.GetSupportedOperations names it).</summary>
		public bool HasSupport(string operation) {
			foreach (string item in ProviderSettings.GetSupportedOperations().Split(','))
				if (StringHelper.EqualsIgnoreCase(item.Trim(), operation)) return true;
			return false;
		}

		/// <summary>The catalogs of the data access; a provider that names none has the connection's own.</summary>
		public CatalogInfo[] GetCatalogs() {
			CatalogInfo[] catalogs = GetDataAccess().GetCatalogs();
			return catalogs.Length > 0 ? catalogs : new CatalogInfo[] { new CatalogInfo(GetCatalogName(), null) };
		}

		/// <summary>The schemas of a catalog; a provider that names none has the connection's own.</summary>
		public SchemaInfo[] GetSchemas(string catalog) {
			SchemaInfo[] schemas = GetDataAccess().GetSchemas(catalog);
			if (schemas.Length > 0) return schemas;
			if (!ErrorContext.fY(catalog) && !ErrorContext.EqualsIC(catalog, GetCatalogName())) return schemas;
			return new SchemaInfo[] { new SchemaInfo(GetCatalogName(), GetSchemaName(), null) };
		}

		/// <summary>The tables of a name, of the types given (none: any), sorted when the options say so.</summary>
		public TableInfoList GetTables(string catalog, string schema, string table, string[] types, TableListOptions options) {
			TableInfoList tables = new TableInfoList();
			foreach (TableInfo info in GetTables(catalog, schema, table)) {
				if (types != null && types.Length > 0 && Array.FindIndex(types, delegate(string t) { return ErrorContext.EqualsIC(t, info.GetTableType()); }) < 0) continue;
				tables.Add(info);
			}
			if (options != null && options.sort) tables.Sort();
			return tables;
		}

		public TableInfoList GetTablesOfCustomizedTypes(string catalog, string schema, string table, string[] types, TableListOptions options) { return GetTables(catalog, schema, table, types, options); }
		public TableInfoList GetTablesAndViews(string catalog, string schema, string table, bool skipReset) { return I(catalog, schema, table, true); }
		public IndexInfoList GetIndexes(string catalog, string schema, string table) { return new IndexInfoList(GetDataAccess().GetIndexes(catalog, schema, table)); }
		public ProcedureInfoList GetProcedures(string catalog, string schema, string procedure, bool skipReset) { return new ProcedureInfoList(GetProcedures(catalog, schema, procedure)); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table, ColumnQueryOptions options) { return GetColumns(catalog, schema, table); }
		public ColumnSet GetColumnSet(string catalog, string schema, string table) { return new ColumnSet(GetColumns(catalog, schema, table)); }

		/// <summary>The foreign keys of a table (kind 1 imported, 2 exported), where the data access knows relations.</summary>
		public ForeignKeyInfo[] GetForeignKeys(string catalog, string schema, string table, int kind) {
			for (IDataAccess access = GetDataAccess(); access != null; access = access.GetNext()) {
				IRelationalDataAccess relational = access as IRelationalDataAccess;
				if (relational != null) return relational.GetForeignKeys(catalog, schema, table, kind);
			}
			return new ForeignKeyInfo[0];
		}

		public void LogError(string text, int level) { xa(text, level); }
		public ResultInfoReader GetResultInfoReader() { return v(); }
		public IDataAccess GetHead() { return GetDataAccess(); }
		public object GetHandle() { return qq(); }

		/// <summary>The last INSERT, UPDATE or DELETE the connection ran (sys_identity).</summary>
		public BatchInfo GetLastBatch() { return lastBatch; }
		public void SetLastBatch(BatchInfo batch) { lastBatch = batch; }
	}

	/// <summary>What the metadata result asks of the connection: the columns of a table.</summary>
	internal interface IConnectionHost {
		ColumnInfo[] GetColumns(string catalog, string schema, string table);
	}

	/// <summary>How tables are listed: catalogs and schemas expanded, a row limit, sorted by name.</summary>
	internal sealed class TableListOptions {
		public bool expandCatalogSchemas;
		public bool limit;
		public bool sort;
	}

	/// <summary>How columns are listed: for the enhanced SQL, from the column listing, with pseudo columns, with the API call column.</summary>
	internal sealed class ColumnQueryOptions {
		public bool enhancedSQL;
		public bool getColumns;
		public bool pseudo;
		public bool showAPICall;
	}

	/// <summary>Narrows the rows of a metadata result (no caller gives one).</summary>
	internal interface ResultTypeFilter {
	}

	/// <summary>The metadata tables answer a whole query themselves: the evaluation is complete.</summary>
	internal sealed class MetadataEvaluationResult : QueryEvaluationResult {
		public MetadataEvaluationResult(SQLQuery query) : base(query) { }
	}

	/// <summary>Makes the metadata's errors: Create gives the provider error of a status.</summary>
	internal static class MetadataErrorFactory {
		public static ApiException Create(int status, string message) { return new ApiException(status.ToString(System.Globalization.CultureInfo.InvariantCulture), message); }
	}

	/// <summary>The type name of an engine data type.</summary>
	internal static class DataTypeNames {
		public static string GetName(int dataType) { return ColumnFactory.A(dataType); }

		/// <summary>The digits a value of a number type holds (0 for other types).</summary>
		public static int GetPrecision(int dataType) {
			switch (dataType) {
				case ColumnInfo.DATA_TYPE_TINYINT: return 3;
				case ColumnInfo.DATA_TYPE_SMALLINT: return 5;
				case ColumnInfo.DATA_TYPE_INTEGER: return 10;
				case ColumnInfo.DATA_TYPE_BIGINT: return 19;
				case ColumnInfo.DATA_TYPE_FLOAT: return 7;
				case ColumnInfo.DATA_TYPE_DOUBLE: return 15;
				case ColumnInfo.DATA_TYPE_DECIMAL: return 28;
				default: return 0;
			}
		}
		/// <summary>The digits after the point of a number type (a decimal keeps 10, the others none).</summary>
		public static int GetScale(int dataType) { return dataType == ColumnInfo.DATA_TYPE_DECIMAL ? 10 : 0; }
		/// <summary>The width of a value: a number's digits, sign and point; a date's text; 0 when unbounded.</summary>
		public static int GetColumnSize(int dataType, int scale) {
			int precision = GetPrecision(dataType);
			if (precision > 0) return precision + 1 + (scale > 0 ? 1 : 0);
			switch (dataType) {
				case ColumnInfo.DATA_TYPE_BOOLEAN: return 5;
				case ColumnInfo.DATA_TYPE_DATE: return 10;
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return 23;
				case ColumnInfo.DATA_TYPE_TIME: return 12;
				default: return 0;
			}
		}
	}

	/// <summary>Matches a value against a pattern that ErrorContext.ToLikePattern made, any case.</summary>
	internal static class LikeMatcher {
		public static bool IsMatch(string value, string pattern) { return value != null && Regex.IsMatch(value, pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline); }
		/// <summary>Whether a value matches a LIKE pattern ('%' any text, '_' one character).</summary>
		public static bool C(string value, string like) { return IsMatch(value, ErrorContext.ToLikePattern(like)); }
	}

	/// <summary>
	/// The column names of a metadata query: FindColumns takes the columns of its table (by
	/// lower-case table name) and R gives a column of the table, failing for an unknown one.
	/// </summary>
	internal sealed class ResultMapBuilder {
		private readonly IDataConnection connection;
		private KeyIndexMap<string, ColumnSet> tables = new KeyIndexMap<string, ColumnSet>();

		public ResultMapBuilder(IDataConnection connection) { this.connection = connection; }

		public void FindColumns(SqlParser query, KeyIndexMap<string, ColumnSet> mapping) { tables = mapping; }

		public ColumnInfo R(string table, string column) {
			ColumnSet columns = table == null ? null : tables.m(table.ToLower());
			if (columns == null) foreach (ColumnSet c in tables.Values) { columns = c; break; }
			return columns == null ? null : columns.R(column);
		}
	}

	/// <summary>Walks a metadata query: each plain column it names must be a column of the table.</summary>
	internal sealed class ColumnRewriteVisitor : ISqlQueryVisitor {
		private readonly ResultMapBuilder columns;
		private readonly string table;

		public ColumnRewriteVisitor(IDataConnection connection, ResultMapBuilder columns, string catalog, string schema, string table, KeyIndexMap<string, ColumnSet> mapping) {
			this.columns = columns;
			this.table = table;
		}

		public void Visit(SqlStatement statement) { }
		public void Visit(SqlTable t) { }
		public void Visit(SqlConditionNode condition) { }
		public void Visit(SqlColumn column) {
			if (column is SqlGeneralColumn && !(column is SqlWildcardColumn)) columns.R(table, column.GetColumnName());
		}
	}

	/// <summary>
	/// The rows of a metadata table as a result: the columns are the table's (all for *, else the
	/// ones the query names, in its order), a value is read as its column's type.
	/// </summary>
	internal sealed class MetadataResultSet : RowResultSet {
		public MetadataResultSet(ExpressionList<Item> rows, SqlQueryStatement select, IConnectionHost host, ResultTypeFilter filter)
			: base(Choose(select, host), new List<Item>(rows)) { }

		private static ColumnInfo[] Choose(SqlQueryStatement select, IConnectionHost host) {
			ColumnSet all = new ColumnSet(host.GetColumns(null, null, select.GetTableName()));
			bool every = select.GetColumns() == null || select.GetColumns().Size() == 0;
			if (!every) foreach (SqlColumn c in select.GetColumns()) if (c is SqlWildcardColumn) every = true;
			if (every) return all.ToArray();
			List<ColumnInfo> chosen = new List<ColumnInfo>();
			foreach (SqlColumn c in select.GetColumns()) chosen.Add(all.R(c.GetColumnName()));
			return chosen.ToArray();
		}
	}

	/// <summary>
	/// A row of a metadata table made from a shared column map (lower-case name to place) and the
	/// values in those places (RowDefinition), named by a prefix (ResultRowName).
	/// </summary>
	internal sealed class RowDefinition {
		public readonly ObjectMap Map;
		public readonly ObjectList Values;
		public RowDefinition(bool ignoreCase, ObjectMap map, ObjectList values, ObjectList extra) { Map = map; Values = values; }
	}

	internal sealed class ResultRowName {
		public readonly string Prefix;
		public readonly RowDefinition Definition;
		public ResultRowName(string prefix, RowDefinition definition) { Prefix = prefix; Definition = definition; }
	}

	internal sealed class ResultRowSet : Item {
		public ResultRowSet(ResultRowName name, bool readOnly) {
			string[] names = new string[name.Definition.Values.Count];
			foreach (DictionaryEntry e in name.Definition.Map) {
				int place = Convert.ToInt32(e.Value);
				if (place >= 0 && place < names.Length) names[place] = (string)e.Key;
			}
			for (int i = 0; i < names.Length; i++)
				if (names[i] != null) AddEntry(name.Prefix + names[i], name.Definition.Values[i] == null ? null : Convert.ToString(name.Definition.Values[i], System.Globalization.CultureInfo.InvariantCulture));
		}
	}

	/// <summary>The last INSERT, UPDATE or DELETE of a connection: its table, the rows the service gave back, its batch id and statement.</summary>
	internal sealed class BatchInfo {
		private readonly SqlTable table;
		private readonly ExpressionList<Item> results;
		private readonly string batchId;
		private readonly SqlParser query;

		public BatchInfo(SqlTable table, ExpressionList<Item> results, string batchId, SqlParser query) {
			this.table = table;
			this.results = results;
			this.batchId = batchId;
			this.query = query;
		}

		public SqlTable GetTable() { return table; }
		public ExpressionList<Item> GetResults() { return results; }
		public string GetBatchId() { return batchId; }
		public SqlParser GetQuery() { return query; }
	}

	/// <summary>A query a connection runs or ran (sys_querystats).</summary>
	internal sealed class RunningQuery {
		public string Id;
		public string ConnectionId;
		public string Sql;
		public bool IsRunning;
		public QueryTime StartTime;
		public long AffectedRows;
	}

	/// <summary>A moment, written in UTC in a Java-style date format.</summary>
	internal sealed class QueryTime {
		private readonly DateTime utc;
		public QueryTime(DateTime utc) { this.utc = utc; }
		public string ToUTCString(string format) { return NumberFormatter.m(utc.ToString("o", System.Globalization.CultureInfo.InvariantCulture), false, true).Mv(format); }
	}

	/// <summary>
	/// The queries connections run (sys_querystats): the provider keeps no statistics of its
	/// queries, so there is none to report.
	/// </summary>
	internal static class QueryStatsRepository {
		public static RunningQuery[] GetQueries(string connectionId, string id) { return new RunningQuery[0]; }
	}

	/// <summary>
	/// The REPLICATE jobs of a connection (sys_syncstatus): the provider runs no replication (no
	/// cache database is in the build), so there is no job to report.
	/// </summary>
	internal sealed class ReplicationStatus {
		private ReplicationStatus() { }
		public static ReplicationStatus Get(ConnectionHandle connection, object handle) { return new ReplicationStatus(); }
		public void Populate(SqlReplicateStatement replicate) { }
		public bool Next() { return false; }
		public string GetReplicateId() { return null; }
		public string GetQuery() { return null; }
		public string GetSource() { return null; }
		public string GetDestination() { return null; }
		public string GetOther() { return null; }
		public QueryTime GetLastModTime() { return null; }
		public QueryTime GetLastRunTime() { return null; }
		public long GetAffectedRows() { return 0; }
		public string GetInfo() { return null; }
		public string GetStatus() { return null; }
	}

	/// <summary>A metadata list whose items are narrowed by a name pattern (ApplyFilter, LIKE as in ColumnSet).</summary>
	internal abstract class MetadataList<T> {
		protected readonly List<T> items = new List<T>();

		protected MetadataList(T[] values) { if (values != null) items.AddRange(values); }

		public int Count() { return items.Count; }
		public void Add(T item) { items.Add(item); }
		public T[] ToArray() { return items.ToArray(); }
		protected abstract string Field(T item, string property);

		public void ApplyFilter(int kind, string pattern, string property) {
			Regex like = new Regex(ErrorContext.ToLikePattern(pattern), RegexOptions.IgnoreCase | RegexOptions.Singleline);
			items.RemoveAll(delegate(T item) {
				string value = Field(item, property);
				return value == null || !like.IsMatch(value);
			});
		}
	}

	internal sealed class IndexInfoList : MetadataList<IndexInfo> {
		public IndexInfoList(IndexInfo[] values) : base(values) { }
		public IndexInfo GetIndex(int i) { return items[i]; }
		protected override string Field(IndexInfo item, string property) {
			return ErrorContext.EqualsIC(property, "SchemaName") ? item.GetSchemaName() : ErrorContext.EqualsIC(property, "TableName") ? item.GetTableName() : item.GetIndexName();
		}
	}

	internal sealed class ProcedureInfoList : MetadataList<SpInfo> {
		public ProcedureInfoList(SpInfo[] values) : base(values) { }
		public SpInfo GetProcedure(int i) { return items[i]; }
		protected override string Field(SpInfo item, string property) {
			return ErrorContext.EqualsIC(property, "SchemaName") ? item.GetSchemaName() : ErrorContext.EqualsIC(property, "ProcedureType") ? item.GetProcedureType() : item.GetProcedureName();
		}
	}

	internal sealed class ParameterInfoList : MetadataList<SpParameterInfo> {
		public ParameterInfoList(SpParameterInfo[] values) : base(values) { }
		public SpParameterInfo GetParameter(int i) { return items[i]; }
		public static implicit operator ParameterInfoList(SpParameterInfo[] values) { return new ParameterInfoList(values); }
		protected override string Field(SpParameterInfo item, string property) {
			return ErrorContext.EqualsIC(property, "SchemaName") ? item.GetSchemaName() : ErrorContext.EqualsIC(property, "ProcedureName") ? item.GetProcedureName() : item.GetParameterName();
		}
	}

	/// <summary>The count of an untyped map, as the metadata asks it.</summary>
	internal static class MapExtensions {
		public static int Count(this ObjectMap map) { return map.Count; }
	}
}

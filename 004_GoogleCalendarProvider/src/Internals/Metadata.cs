using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>The metadata tables can answer a whole query themselves: the result is complete.</summary>
	internal sealed class MetadataEvaluationResult : IQueryEvaluationResult {
		private readonly SQLQuery query;
		public MetadataEvaluationResult(SQLQuery query) { this.query = query; }
		public ResultInfo GetResultInfo() { return ResultInfo.Complete; }
		public SQLQuery GetExecutableQuery() { return query; }
		public ODataProvider.ValueList<object> GetUnsupportedElements() { return new ODataProvider.ValueList<object>(); }
		public ODataProvider.StringDictionary<OperationRank, ODataProvider.ValueList<object>> GetUnsupportedOperations() { return new ODataProvider.StringDictionary<OperationRank, ODataProvider.ValueList<object>>(); }
		public ODataProvider.StringDictionary<object, object> GetExecutionTips() { return new ODataProvider.StringDictionary<object, object>(); }
	}

	/// <summary>Makes the metadata's errors: Create gives the provider error of a code.</summary>
	internal static class MetadataErrors {
		public static Exception Create(int code, string message) { return ExceptionMapper.Create(code, message); }
	}

	/// <summary>Makes an empty row of a metadata table.</summary>
	internal static class RowFactory {
		public static HttpHeaderSet CreateRow() { return new HttpHeaderSet(); }
	}

	/// <summary>The type name of an engine data type.</summary>
	internal static class DataTypeNames {
		public static string GetName(int dataType) { return ColumnFilter.a(dataType); }
	}

	/// <summary>Matches a value against a LIKE pattern.</summary>
	internal static class LikeMatcher {
		public static bool IsMatch(string value, string pattern) { return ConnectionStringUtil.MW(pattern, value); }
	}

	/// <summary>How tables are listed: expand catalogs and schemas, include hidden ones, sort.</summary>
	internal sealed class TableListOptions {
		public bool ExpandCatalogSchemas;
		public bool IncludeHidden;
		public bool Sort;
	}

	/// <summary>How columns are listed: with pseudo columns, hidden ones, resolved types, the API call column.</summary>
	internal sealed class ColumnListOptions {
		public bool PseudoColumns;
		public bool IncludeHidden;
		public bool ResolveTypes;
		public bool ApiCallColumn;
	}

	/// <summary>A list of metadata items whose string fields can be filtered by name (p).</summary>
	internal abstract class MetadataCollection<T> : ColumnCollection<T> {
		protected MetadataCollection(T[] items) : base(items ?? new T[0]) { }
		public override int Compare(T t1, T t2) { return CompareNames(GetKeyName(t1), GetKeyName(t2)); }
	}

	/// <summary>The indexes of tables.</summary>
	internal sealed class IndexInfoCollection : MetadataCollection<IndexInfo> {
		public IndexInfoCollection(IndexInfo[] items) : base(items) { }
		protected internal override string GetKeyName(IndexInfo t) { return t.GetIndexName(); }
		protected internal override string GetFieldValue(IndexInfo t, string field) {
			switch (field) { case "SchemaName": return t.GetSchemaName(); case "TableName": return t.GetTableName(); default: return t.GetIndexName(); }
		}
	}

	/// <summary>Procedures.</summary>
	internal sealed class ProcedureInfoCollection : MetadataCollection<SpInfo> {
		public ProcedureInfoCollection(SpInfo[] items) : base(items) { }
		protected internal override string GetKeyName(SpInfo t) { return t.GetProcedureName(); }
		protected internal override string GetFieldValue(SpInfo t, string field) {
			switch (field) { case "SchemaName": return t.GetSchemaName(); case "ProcedureType": return t.GetProcedureType(); default: return t.GetProcedureName(); }
		}
	}

	/// <summary>Procedure parameters.</summary>
	internal sealed class ParameterInfoCollection : MetadataCollection<SpParameterInfo> {
		public ParameterInfoCollection(SpParameterInfo[] items) : base(items) { }
		protected internal override string GetKeyName(SpParameterInfo t) { return t.GetParameterName(); }
		protected internal override string GetFieldValue(SpParameterInfo t, string field) {
			switch (field) { case "SchemaName": return t.GetSchemaName(); case "ProcedureName": return t.GetProcedureName(); default: return t.GetParameterName(); }
		}
	}

	/// <summary>A metadata row made from a column map and values.</summary>
	internal sealed class MetadataRowSource {
		public readonly ObjectDictionary Map;
		public readonly CallbackList Values;
		public MetadataRowSource(bool ignoreCase, ObjectDictionary map, CallbackList values, object extra) { Map = map; Values = values; }
	}

	internal sealed partial class HttpResponseWriter {
		public readonly MetadataRowSource Source;
		public HttpResponseWriter(string prefix, MetadataRowSource source) { Source = source; }
	}

	/// <summary>A row whose names are a shared column map and whose values are a list.</summary>
	internal sealed partial class ExecutionGate : HttpHeaderSet {
		public ExecutionGate(HttpResponseWriter writer, bool readOnly) {
			setColumnMap(writer.Source.Map);
			setValues(writer.Source.Values);
		}
	}

	/// <summary>The enhanced-SQL layer of a data-access chain.</summary>
	internal interface IEnhancedSqlAccess { }

	/// <summary>
	/// Resolves the column references of a metadata query: U takes the columns of the query's
	/// table (by lower-case table name), Find gives a column of it.
	/// </summary>
	internal sealed class MetadataColumnResolver {
		private readonly NativeConnection2 connection;
		private KeyedRows<string, ColumnInfoCollection> tables = new KeyedRows<string, ColumnInfoCollection>();
		public MetadataColumnResolver(NativeConnection2 connection) { this.connection = connection; }
		public void U(SqlParser parser, KeyedRows<string, ColumnInfoCollection> tableColumns) { tables = tableColumns; }
		public ColumnInfo Find(string table, string column) {
			ColumnInfoCollection columns = table == null ? null : tables.getValue(table.ToLower());
			if (columns == null) foreach (ColumnInfoCollection c in tables.Values) { columns = c; break; }
			return columns == null ? null : columns.ContainsName(column);
		}
	}

	/// <summary>
	/// Walks a metadata query and checks that each column it names is a column of the table;
	/// an unknown column fails the query.
	/// </summary>
	internal sealed class ColumnReferenceVisitor : ISqlQueryVisitor {
		private readonly MetadataColumnResolver resolver;
		private readonly string table;
		public ColumnReferenceVisitor(NativeConnection2 connection, MetadataColumnResolver resolver, string catalog, string schema, string table, KeyedRows<string, ColumnInfoCollection> tableColumns) {
			this.resolver = resolver;
			this.table = table;
		}
		public void Visit(SqlStatement statement) { }
		public void Visit(SqlTable t) { }
		public void Visit(SqlConditionNode condition) { }
		public void Visit(SqlColumn column) {
			if (column is SqlGeneralColumn) resolver.Find(table, column.GetColumnName());
		}
	}

	/// <summary>Runs a query for the metadata: ReadTable gives the result of reading a whole table.</summary>
	internal sealed class MetadataQueryRunner {
		private readonly NativeConnection2 connection;
		public MetadataQueryRunner(NativeConnection2 connection) { this.connection = connection; }
		public IResultSet ReadTable(string table) {
			return connection.GetDataAccess().ExecuteQuery(new SQLQuery(SqlParser.Parse("SELECT * FROM [" + table + "]"), (int)System.Data.CommandType.Text), new QueryParameterCollection(), 0);
		}
	}

	/// <summary>
	/// The last INSERT, UPDATE or DELETE of a connection: its table (T), the rows the service gave
	/// back (a), its batch id (D) and its statement (c); sys_identity reads it.
	/// </summary>
	internal sealed class CacheTableWriter {
		private SqlTable table;
		private SimpleList<HttpHeaderSet> rows;
		private string batch;
		private SqlParser statement;
		private int affected = -1;
		public CacheTableWriter(SqlTable table, SimpleList<HttpHeaderSet> rows, string batch, SqlParser statement) {
			this.table = table; this.rows = rows; this.batch = batch; this.statement = statement;
		}
		public SqlTable T() { return table; }
		public SimpleList<HttpHeaderSet> a() { return rows; }
		public string D() { return batch; }
		public SqlParser c() { return statement; }
		/// <summary>Keeps a table's result of a batch: the rows and the rows affected (DataAccessBase).</summary>
		public void Store(SqlTable table, string batch, SimpleList<HttpHeaderSet> rows, int affected) {
			this.table = table; this.batch = batch; this.rows = rows; this.affected = affected;
		}
		public int GetAffectedRows() { return affected; }
		/// <summary>Keeps a statement's result of a batch (the CACHE statement): its table, and the rows it affected.</summary>
		public void v(string batch, SqlParser statement, IResultSet result) {
			Store(statement.GetStatement() == null ? null : statement.GetStatement().GetTable(), batch, null, result == null ? -1 : result.GetRowsAffected());
			this.statement = statement;
		}
	}

	/// <summary>
	/// The status of the REPLICATE jobs a connection ran (sys_syncstatus): x gives the reader for
	/// a connection's replication cache and narrows it to one statement, D moves to the next job.
	/// The provider runs no replication (its cache executor is not in the build), so there are no
	/// jobs to report.
	/// </summary>
	internal sealed class SyncStatusReader {
		private SyncStatusReader() { }
		public static SyncStatusReader x(NativeConnection2 connection, object cache) { return new SyncStatusReader(); }
		public void x(SqlReplicateStatement replicate) { }
		public bool D() { return false; }
		public string T() { return null; }
		public string g() { return null; }
		public string U() { return null; }
		public string Q() { return null; }
		public string L() { return null; }
		public TimeStamp o() { return null; }
		public TimeStamp B() { return null; }
		public long e() { return 0; }
		public string c() { return null; }
		public string I() { return null; }
	}
}

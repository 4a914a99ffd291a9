using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

using EvdeFen.Sql;

namespace Twitter.Connector
{
    /// <summary>The metadata tables answer a whole query themselves: the result is complete.</summary>
    internal sealed class MetadataEvaluationResult : QueryEvaluationResult
    {
        public MetadataEvaluationResult(SQLQuery query) : base(query) { }
    }

    /// <summary>The errors of the metadata tables: Create makes one with its HTTP-like code.</summary>
    internal static class MetadataErrors
    {
        public static ConnectorException Create(int code, string message)
        {
            return new ConnectorException(code.ToString(System.Globalization.CultureInfo.InvariantCulture), message);
        }
    }

    /// <summary>Execution modes of a query: IsSchemaOnly tells schema-only (CommandBehavior.SchemaOnly).</summary>
    internal static class ExecutionModes
    {
        public static bool IsSchemaOnly(int behavior) { return (behavior & (int)System.Data.CommandBehavior.SchemaOnly) != 0; }
    }

    /// <summary>Makes an empty row of a metadata table.</summary>
    internal static class MetadataRows
    {
        public static ExecutionContext2 NewRow() { return new RecordAdapter(); }
    }

    /// <summary>The type name of an engine data type, as schema scripts write it.</summary>
    internal static class DataTypeNames
    {
        public static string Of(int dataType)
        {
            switch (dataType)
            {
                case ColumnInfo.DATA_TYPE_BOOLEAN: return "boolean";
                case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT: return "int";
                case ColumnInfo.DATA_TYPE_BIGINT: return "long";
                case ColumnInfo.DATA_TYPE_DATE: return "date";
                case ColumnInfo.DATA_TYPE_TIMESTAMP: return "datetime";
                case ColumnInfo.DATA_TYPE_TIME: return "time";
                case ColumnInfo.DATA_TYPE_DECIMAL: return "decimal";
                case ColumnInfo.DATA_TYPE_DOUBLE: return "double";
                case ColumnInfo.DATA_TYPE_FLOAT: return "float";
                case ColumnInfo.DATA_TYPE_BINARY: return "binary";
                default: return "string";
            }
        }
    }

    /// <summary>Matches a value against a LIKE pattern ('%' any text, '_' one character, '\' escapes), without regard to case.</summary>
    internal static class LikePattern
    {
        public static bool Matches(string value, string pattern)
        {
            if (pattern == null || value == null)
                return false;
            StringBuilder regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '\\' && i + 1 < pattern.Length) regex.Append(Regex.Escape(pattern[++i].ToString()));
                else if (c == '%') regex.Append(".*");
                else if (c == '_') regex.Append('.');
                else regex.Append(Regex.Escape(c.ToString()));
            }
            return Regex.IsMatch(value, regex.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }
    }

    /// <summary>Whether an expression is a parameter (@name).</summary>
    internal static class ParameterExpressions
    {
        public static bool IsParameter(SqlExpression expression)
        {
            SqlValueExpression value = expression as SqlValueExpression;
            return value != null && value.IsParameter();
        }
    }

    /// <summary>
    /// The encoded message texts of the part (BVr: the text of an id). They are hidden data and
    /// are not decoded here: the given text comes back as it is.
    /// </summary>
    internal static class VI
    {
        public static string BVr(string text, int id) { return text; }
    }

    /// <summary>
    /// The column factory of the metadata tables: Column makes a column of a sys_ table (its place,
    /// size and type name, key, nullable, hidden, description, reference, default, read-only,
    /// extra information, auto-increment), ColumnWithExtraInfo the same with extra information from a bag;
    /// PseudoColumnPairs reads the PseudoColumns setting ("Table=Column" pairs, '*' any) into the pairs
    /// that name a table, IsPseudoColumn tells whether a column is among them.
    /// </summary>
    internal static class ColumnFactory
    {
        public static ColumnInfo Column(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
            bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly,
            SharePointProvider.RequestParameters extra, bool isAutoIncrement)
        {
            return new ColumnInfo(ordinal, null, catalog, schema, table, table, name, name, DataType(typeName), StringHelper.ToInt(size, 0), 0, 0, typeName,
                false, false, StringHelper.ParseBoolean(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extra);
        }

        public static ColumnInfo ColumnWithExtraInfo(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
            bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly,
            SharePointProvider.RequestParameters extra, bool isAutoIncrement, bool isDbGenerated, object source, ItemBag extraInfo)
        {
            SharePointProvider.RequestParameters values = new SharePointProvider.RequestParameters();
            if (extraInfo != null)
                foreach (string key in extraInfo.Keys)
                    values.Add(key, extraInfo.Get(key));
            return Column(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, values, isAutoIncrement);
        }

        public static IResultSink<string[]> PseudoColumnPairs(string setting, string table)
        {
            IResultSink<string[]> pairs = new IResultSink<string[]>();
            if (StringHelper.IsNullOrEmpty(setting))
                return pairs;
            foreach (string item in setting.Split(','))
            {
                int eq = item.IndexOf('=');
                if (eq <= 0)
                    continue;
                string t = item.Substring(0, eq).Trim();
                string c = item.Substring(eq + 1).Trim();
                if (t == "*" || StringHelper.EqualsIgnoreCase(t, table))
                    pairs.Add(new string[] { t, c });
            }
            return pairs;
        }

        public static bool IsPseudoColumn(IResultSink<string[]> pairs, string column)
        {
            foreach (string[] pair in pairs)
                if (pair[1] == "*" || StringHelper.EqualsIgnoreCase(pair[1], column))
                    return true;
            return false;
        }

        private static int DataType(string typeName)
        {
            switch ((typeName ?? "").ToLowerInvariant())
            {
                case "boolean": case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
                case "int": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
                case "long": case "bigint": return ColumnInfo.DATA_TYPE_BIGINT;
                case "date": return ColumnInfo.DATA_TYPE_DATE;
                case "datetime": case "timestamp": return ColumnInfo.DATA_TYPE_TIMESTAMP;
                case "time": return ColumnInfo.DATA_TYPE_TIME;
                case "decimal": return ColumnInfo.DATA_TYPE_DECIMAL;
                case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
                case "float": return ColumnInfo.DATA_TYPE_FLOAT;
                default: return ColumnInfo.DATA_TYPE_VARCHAR;
            }
        }
    }

    /// <summary>
    /// A list of metadata items whose fields can be filtered: Filter keeps the items whose field
    /// matches (match type 5: LIKE pattern; any other: equal without regard to case), Count is the
    /// count, Sort sorts by catalog, schema and name.
    /// </summary>
    internal abstract class MetadataList<T>
    {
        protected readonly List<T> items;

        protected MetadataList(T[] items)
        {
            this.items = new List<T>(items ?? new T[0]);
        }

        protected abstract string Field(T item, string field);

        public void Filter(int matchType, string pattern, string field)
        {
            items.RemoveAll(item => matchType == 5 ? !LikePattern.Matches(Field(item, field), pattern) : !StringHelper.EqualsIgnoreCase(Field(item, field), pattern));
        }

        public int Count() { return items.Count; }

        public void Sort()
        {
            List<T> sorted = new List<T>(items);
            sorted.Sort((a, b) =>
            {
                int r = string.Compare(Field(a, "CatalogName"), Field(b, "CatalogName"), StringComparison.OrdinalIgnoreCase);
                if (r == 0) r = string.Compare(Field(a, "SchemaName"), Field(b, "SchemaName"), StringComparison.OrdinalIgnoreCase);
                return r != 0 ? r : string.Compare(Field(a, null), Field(b, null), StringComparison.OrdinalIgnoreCase);
            });
            items.Clear();
            items.AddRange(sorted);
        }
    }

    /// <summary>Tables and views (Get gives one).</summary>
    internal sealed class TableList : MetadataList<TableInfo>
    {
        public TableList(TableInfo[] tables) : base(tables) { }
        public TableInfo Get(int index) { return items[index]; }
        internal void Add(TableInfo[] tables) { items.AddRange(tables ?? new TableInfo[0]); }
        internal void RemoveHidden() { items.RemoveAll(t => t.GetIsHidden()); }

        protected override string Field(TableInfo t, string field)
        {
            switch (field)
            {
                case "CatalogName": return t.GetCatalogName();
                case "SchemaName": return t.GetSchemaName();
                case "TableType": return t.GetTableType();
                default: return t.GetTableName();
            }
        }
    }

    /// <summary>Indexes (Get gives one).</summary>
    internal sealed class IndexList : MetadataList<IndexInfo>
    {
        public IndexList(IndexInfo[] indexes) : base(indexes) { }
        public IndexInfo Get(int index) { return items[index]; }

        protected override string Field(IndexInfo t, string field)
        {
            switch (field)
            {
                case "CatalogName": return t.GetCatalogName();
                case "SchemaName": return t.GetSchemaName();
                case "TableName": return t.GetTableName();
                default: return t.GetIndexName();
            }
        }
    }

    /// <summary>Procedures (Get gives one).</summary>
    internal sealed class ProcedureList : MetadataList<SpInfo>
    {
        public ProcedureList(SpInfo[] procedures) : base(procedures) { }
        public SpInfo Get(int index) { return items[index]; }

        protected override string Field(SpInfo t, string field)
        {
            switch (field)
            {
                case "CatalogName": return t.GetCatalogName();
                case "SchemaName": return t.GetSchemaName();
                case "ProcedureType": return t.GetProcedureType();
                default: return t.GetProcedureName();
            }
        }
    }

    /// <summary>Procedure parameters (Get gives one; ColumnName is the parameter's name).</summary>
    internal sealed class ProcedureParameterList : MetadataList<SpParameterInfo>
    {
        public ProcedureParameterList(SpParameterInfo[] parameters) : base(parameters) { }
        public SpParameterInfo Get(int index) { return items[index]; }

        protected override string Field(SpParameterInfo t, string field)
        {
            switch (field)
            {
                case "CatalogName": return t.GetCatalogName();
                case "SchemaName": return t.GetSchemaName();
                case "ColumnName": return t.GetParameterName();
                default: return t.GetProcedureName();
            }
        }
    }

    /// <summary>How tables are listed: expand catalogs and schemas, include hidden ones, sort.</summary>
    internal sealed class TableListOptions
    {
        public bool ExpandCatalogSchemas;
        public bool IncludeHidden;
        public bool SortTables;
    }

    /// <summary>How columns are described: resolved types, hidden ones, pseudo columns, the API call column.</summary>
    internal sealed class ColumnListOptions
    {
        public bool ResolvedTypes;
        public bool IncludeHidden;
        public bool PseudoColumns;
        public bool ApiCallColumn;
    }

    /// <summary>
    /// A row of positional values (the values of ItemList) under the column names of a map
    /// (name to position).
    /// </summary>
    internal sealed class PositionalRow
    {
        public readonly ItemBag Map;
        public readonly ItemList Values;

        public PositionalRow(bool ignoreCase, ItemBag map, ItemList values, object extra)
        {
            Map = map;
            Values = values;
        }
    }

    /// <summary>
    /// The last INSERT, UPDATE or DELETE of a connection: its table, the rows the service
    /// gave back, its batch id and its statement; sys_identity reads it.
    /// </summary>
    internal sealed class LastWrite
    {
        private readonly SqlTable table;
        private readonly IResultSink<ExecutionContext2> rows;
        private readonly string batch;
        private readonly SqlParser statement;

        public LastWrite(SqlTable table, IResultSink<ExecutionContext2> rows, string batch, SqlParser statement)
        {
            this.table = table;
            this.rows = rows;
            this.batch = batch;
            this.statement = statement;
        }

        public SqlTable Table() { return table; }
        public IResultSink<ExecutionContext2> Rows() { return rows; }
        public string BatchId() { return batch; }
        public SqlParser Statement() { return statement; }
    }

    /// <summary>Runs a query for the metadata: ReadTable gives the result of reading a whole table.</summary>
    internal sealed class MetadataQueryRunner
    {
        private readonly ConnectionInfo connection;
        public MetadataQueryRunner(ConnectionInfo connection) { this.connection = connection; }

        public IResultSet ReadTable(string table)
        {
            return connection.CreateDataAccess().ExecuteQuery(new SQLQuery(SqlParser.Parse("SELECT * FROM [" + table + "]"), (int)System.Data.CommandType.Text), new QueryParameterCollection(), 0);
        }
    }

    /// <summary>
    /// One query a connection ran or runs (sys_querystats): its id, connection id, SQL,
    /// whether it still runs, its start and the rows it affected.
    /// </summary>
    internal sealed class QueryStatsEntry
    {
        public string Id;
        public string ConnectionId;
        public string Sql;
        public bool Running;
        public DateTimeValue StartTime;
        public long RowsAffected;
    }

    /// <summary>
    /// Keeps the queries the connections run: Start registers one, End marks it done with its
    /// row count, Find lists them for a connection id and a query id (null for any).
    /// </summary>
    internal static class QueryStatsRegistry
    {
        private static readonly List<QueryStatsEntry> queries = new List<QueryStatsEntry>();
        private static int lastId;

        public static QueryStatsEntry Start(string connectionId, string sql)
        {
            QueryStatsEntry q = new QueryStatsEntry();
            lock (queries)
            {
                q.Id = (++lastId).ToString(System.Globalization.CultureInfo.InvariantCulture);
                q.ConnectionId = connectionId;
                q.Sql = sql;
                q.Running = true;
                q.StartTime = new DateTimeValue();
                queries.Add(q);
            }
            return q;
        }

        public static void End(QueryStatsEntry query, long affectedRows)
        {
            lock (queries)
            {
                query.Running = false;
                query.RowsAffected = affectedRows;
            }
        }

        public static QueryStatsEntry[] Find(string connectionId, string queryId)
        {
            lock (queries)
            {
                return queries.FindAll(q => (StringHelper.IsNullOrEmpty(connectionId) || q.ConnectionId == connectionId) && (StringHelper.IsNullOrEmpty(queryId) || q.Id == queryId)).ToArray();
            }
        }
    }

    /// <summary>
    /// The status of the REPLICATE jobs a connection ran (sys_syncstatus): Open gives the reader for
    /// a connection's replication cache, Select narrows it to one statement, Next moves to the next job;
    /// the others give the current job's columns.
    /// The provider keeps no replication cache (its cache writers are not in the build), so
    /// there are no jobs to report.
    /// </summary>
    internal sealed class ReplicationStatus
    {
        private ReplicationStatus() { }
        public static ReplicationStatus Open(ConnectionInfo connection, object cache) { return new ReplicationStatus(); }
        public void Select(SqlReplicateStatement replicate) { }
        public bool Next() { return false; }
        public string ReplicateId() { return null; }
        public string Query() { return null; }
        public string Source() { return null; }
        public string Destination() { return null; }
        public string Other() { return null; }
        public DateTimeValue LastModTime() { return null; }
        public DateTimeValue LastRunTime() { return null; }
        public long AffectedRows() { return 0; }
        public string Info() { return null; }
        public string Status() { return null; }
    }

    /// <summary>
    /// Resolves the column references of a metadata query: Bind takes the columns of the query's
    /// table (by lower-case table name), Find gives a column of it.
    /// </summary>
    internal sealed class MetadataColumnResolver
    {
        private IndexTable<string, ColumnSource> tables = new IndexTable<string, ColumnSource>();
        public MetadataColumnResolver(ConnectionInfo connection) { }
        public void Bind(SqlParser parser, IndexTable<string, ColumnSource> tableColumns) { tables = tableColumns; }

        public ColumnInfo Find(string table, string column)
        {
            ColumnSource columns = table == null ? null : tables.Get(table.ToLower());
            if (columns == null && tables.Count() > 0)
            {
                Cursor keys = tables.GetCursor();
                keys.MoveNext();
                columns = tables.Get((string)keys.GetCurrent());
            }
            return columns == null ? null : ColumnResolver.GetColumn(column, columns);
        }
    }

    /// <summary>
    /// Walks a metadata query and checks that each column it names is a column of the table; an
    /// unknown column fails the query.
    /// </summary>
    internal sealed class MetadataColumnValidator : ISqlQueryVisitor
    {
        private readonly MetadataColumnResolver resolver;
        private readonly string table;

        public MetadataColumnValidator(ConnectionInfo connection, MetadataColumnResolver resolver, string catalog, string schema, string table, IndexTable<string, ColumnSource> tableColumns)
        {
            this.resolver = resolver;
            this.table = table;
        }

        public void Visit(SqlStatement statement) { }
        public void Visit(SqlTable t) { }
        public void Visit(SqlConditionNode condition) { }

        public void Visit(SqlColumn column)
        {
            if (column is SqlGeneralColumn && resolver.Find(table, column.GetColumnName()) == null)
                throw MetadataErrors.Create(400, MessageFormatter2.V("The column [{0}] does not exist in the table [{1}].", new object[] { column.GetColumnName(), table }));
        }
    }

    /// <summary>
    /// The rows of a metadata table read as a result: the statement's columns (all for *) of the
    /// table's layout, each read from a row by its name.
    /// </summary>
    internal sealed class MetadataResultSet : RowResultSet
    {
        public MetadataResultSet(IResultSink<ExecutionContext2> rows, SqlQueryStatement select, ConnectionInfo connection, ColumnSource columns)
            : base(Chosen(select, connection, columns), rows.ToList())
        {
        }

        private static ColumnInfo[] Chosen(SqlQueryStatement select, ConnectionInfo connection, ColumnSource columns)
        {
            if (columns == null && select != null)
                columns = new ColumnSource(new MetadataDataAccess(connection).GetColumns(null, null, select.GetTableName()));
            List<ColumnInfo> chosen = new List<ColumnInfo>();
            if (columns == null)
                return chosen.ToArray();
            bool all = select == null || select.GetColumns() == null || select.GetColumns().Size() == 0;
            if (!all)
                foreach (SqlColumn c in select.GetColumns())
                    if (c is SqlWildcardColumn)
                        all = true;
            if (all)
                chosen.AddRange(columns.ToArray());
            else
                foreach (SqlColumn c in select.GetColumns())
                    chosen.Add(ColumnResolver.GetColumn(c.GetColumnName(), columns));
            return chosen.ToArray();
        }
    }

    /// <summary>The metadata's questions to the connection: options, catalogs, tables, columns, procedures, indexes and keys.</summary>
    internal partial class ConnectionInfo
    {
        private LastWrite lastWrite;

        public IDataTypeExtension DataTypeExtension() { return null; }
        public DbOption Options() { return TwitterProviderSetup.DefaultOptionBuilder.Build(); }
        public bool OptionAsBoolean(DbOptions option, bool defaultValue) { return TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsBoolean(option, defaultValue); }
        public string OptionAsString(DbOptions option, string defaultValue) { return TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsString(option, defaultValue); }
        public object OptionAsObject(DbOptions option) { return TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsObject(option); }

        public string OptionAsList(DbOptions option)
        {
            string[] values = TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsStringArray(option, null);
            return values == null ? null : string.Join(",", values);
        }

        /// <summary>Whether the provider supports a feature (ProviderInfo.GetSupportedFeatures).</summary>
        public bool SupportsFeature(string feature)
        {
            return ("," + ProviderInfo.GetSupportedFeatures() + ",").IndexOf("," + feature + ",", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>Writes a line to the connection's log at a level.</summary>
        public void WriteLog(string message, int level) { GetLogger().Log(level, "", message); }

        /// <summary>The data access chain of the connection.</summary>
        public IDataAccess CreateDataAccess() { return TwitterProviderSetup.CreateDataAccess(this, DataAccessOptions.Default); }

        public CatalogInfo[] Catalogs() { return new CatalogInfo[] { new CatalogInfo(Catalog, null) }; }
        public SchemaInfo[] Schemas(string catalog) { return new SchemaInfo[] { new SchemaInfo(Catalog, Schema, null) }; }

        /// <summary>The tables (and views) of the given types ("TABLE", "VIEW"; all for none).</summary>
        public TableList Tables(string catalog, string schema, string table, string[] types, TableListOptions options)
        {
            TableList tables = new TableList(new TableInfo[0]);
            if (types == null || Array.Exists(types, t => StringHelper.EqualsIgnoreCase(t, "TABLE"))) tables.Add(GetTables(catalog, schema, table));
            if (types == null || Array.Exists(types, t => StringHelper.EqualsIgnoreCase(t, "VIEW"))) tables.Add(GetViews(catalog, schema, table));
            if (!options.IncludeHidden) tables.RemoveHidden();
            if (options.SortTables) tables.Sort();
            return tables;
        }

        public TableList TablesOfCustomTypes(string catalog, string schema, string table, string[] types, TableListOptions options) { return Tables(catalog, schema, table, types, options); }
        public TableList Views(string catalog, string schema, string view) { return new TableList(GetViews(catalog, schema, view)); }

        public TableList TablesAndViews(string catalog, string schema, string table, bool hidden)
        {
            TableList tables = new TableList(GetTables(catalog, schema, table));
            tables.Add(GetViews(catalog, schema, table));
            return tables;
        }

        public IndexList Indexes(string catalog, string schema, string table) { return new IndexList(CreateDataAccess().GetIndexes(catalog, schema, table)); }
        public ColumnSource TableColumns(string catalog, string schema, string table) { return new ColumnSource(AllColumns(catalog, schema, table)); }

        /// <summary>A table's columns, without hidden ones unless asked (options.IncludeHidden).</summary>
        public ColumnInfo[] Columns(string catalog, string schema, string table, ColumnListOptions options)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>(AllColumns(catalog, schema, table));
            if (!options.IncludeHidden) columns.RemoveAll(c => c.GetIsHidden());
            return columns.ToArray();
        }

        /// <summary>The columns of a table, or of every table when no table is named.</summary>
        private ColumnInfo[] AllColumns(string catalog, string schema, string table)
        {
            if (!StringHelper.IsNullOrEmpty(table))
                return GetColumns(catalog, schema, table);
            List<ColumnInfo> columns = new List<ColumnInfo>();
            foreach (TableInfo t in GetTables(catalog, schema, null))
                columns.AddRange(GetColumns(catalog, schema, t.GetTableName()));
            return columns.ToArray();
        }

        /// <summary>The foreign keys of a table (type 1: imported, 2: exported): the scripts declare none.</summary>
        public ForeignKeyInfo[] ForeignKeys(string catalog, string schema, string table, int type) { return new ForeignKeyInfo[0]; }

        public ProcedureList Procedures(string catalog, string schema, string procedure, bool hidden) { return new ProcedureList(GetProcedures(catalog, schema, procedure)); }
        public ProcedureParameterList ProcedureParameters(string catalog, string schema, string procedure) { return new ProcedureParameterList(GetProcedureParameters(catalog, schema, procedure)); }

        /// <summary>The last INSERT, UPDATE or DELETE run on this connection (null before any).</summary>
        public LastWrite GetLastWrite() { return lastWrite; }
        internal void SetLastWrite(LastWrite write) { lastWrite = write; }

        public MetadataQueryRunner QueryRunner() { return new MetadataQueryRunner(this); }

        /// <summary>The cache that REPLICATE fills; the provider keeps none.</summary>
        public object ReplicationCache() { return null; }
    }
}

// What the metadata tables (MetadataDataAccess: sys_tables, sys_tablecolumns, sys_connection_props,
// sys_sqlinfo, sys_information ...) run on, written from their calls: the rows and column lists
// they build, the listings of the data connection they filter, the criteria helpers that read a
// value asked for in a WHERE, and the result set the query gets.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Data.CData.RSS;
    using System.Globalization;
    using EvdeFen.Sql;

    /// <summary>Makes an empty row of a metadata table.</summary>
    internal static class RowFactory
    {
        public static IConnectionSettings2 Create() => new ConfigReader();
    }

    /// <summary>Extra information of a column by name (a key and a value).</summary>
    internal class ClaimCollection : TypeMap<string, object>
    {
        public ClaimCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        /// <summary>A map sized for a number of keys (the size is only a hint).</summary>
        public ClaimCollection(int capacity) : this() { }

        public int GetCount() => Count;

        public bool Contains(string key) => ContainsKey(key);

        /// <summary>The keys, walked with MoveNext and GetCurrent (the current key).</summary>
        public ClaimEnumerator GetKeyEnumerator() => new ClaimEnumerator(new List<string>(Keys));
    }

    internal sealed class ClaimEnumerator
    {
        private readonly List<string> keys;
        private int index = -1;

        public ClaimEnumerator(List<string> keys) { this.keys = keys; }

        public bool MoveNext() => ++index < keys.Count;

        public object GetCurrent() => keys[index];
    }

    /// <summary>A list of values of any kind (the values of one positional row).</summary>
    internal class ValueList : List<object>
    {
        public ValueList() { }

        public ValueList(int capacity) : base(capacity) { }
    }

    /// <summary>The values of a positional row and the map from each column name to its place.</summary>
    internal class RowValueSet
    {
        public readonly ClaimCollection Map;
        public readonly ValueList Values;

        public RowValueSet(bool ignoreCase, ClaimCollection map, ValueList values, object extra)
        {
            Map = map;
            Values = values;
        }
    }

    /// <summary>A positional row under a name prefix.</summary>
    internal class ResultItemSource
    {
        public readonly string Prefix;
        public readonly RowValueSet Source;

        public ResultItemSource(string prefix, RowValueSet source)
        {
            Prefix = prefix;
            Source = source;
        }
    }

    /// <summary>A row whose names come from a column map and whose values from a positional list.</summary>
    internal class MutableResultItem : ConfigReader
    {
        public MutableResultItem(ResultItemSource item, bool readOnly)
        {
            foreach (string name in item.Source.Map.Keys)
            {
                int i = (int)item.Source.Map.Get(name);
                object value = i < item.Source.Values.Count ? item.Source.Values[i] : null;
                Push(item.Prefix + name, value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture));
            }
        }
    }

    /// <summary>A pseudo column that the PseudoColumns setting names for a table.</summary>
    internal class PseudoColumnInfo
    {
        public readonly string Table;
        public readonly string Column;

        public PseudoColumnInfo(string table, string column)
        {
            Table = table;
            Column = column;
        }
    }

    /// <summary>The columns of the metadata tables and the PseudoColumns setting.</summary>
    internal static class MetaTools
    {
        /// <summary>
        /// A column of a metadata table: its place, size and type name, whether it is a key and
        /// nullable, whether it is hidden ("true"), its description and reference, whether it is
        /// read-only and whether it counts up by itself.
        /// </summary>
        public static ColumnInfo CreateColumn(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
            bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, object extra, bool isAutoIncrement)
        {
            return CreateExtendedColumn(catalog, schema, table, name, size, ordinal, typeName, isKey, isNullable, hidden, description, reference, defaultValue, isReadonly, extra, isAutoIncrement, false, null, null);
        }

        /// <summary>A column of a metadata table as CreateColumn makes it, with extra information.</summary>
        public static ColumnInfo CreateExtendedColumn(string catalog, string schema, string table, string name, string size, int ordinal, string typeName,
            bool isKey, bool isNullable, string hidden, string description, string reference, string defaultValue, bool isReadonly, object extra, bool isAutoIncrement,
            bool isDbGenerated, object source, ClaimCollection extraInfo)
        {
            global::SharePointProvider.RequestParameters values = new global::SharePointProvider.RequestParameters();
            if (extraInfo != null) foreach (string key in extraInfo.Keys) values.Add(key, extraInfo.Get(key));
            return new ColumnInfo(ordinal, null, catalog, schema, table, table, name, name, RSSTypes.GetDataType(typeName), StringUtil2.ToInt(size, 0), 0, 0, typeName,
                isDbGenerated, false, StringUtil2.ToBoolean(hidden, false), isNullable, isReadonly, isKey, isAutoIncrement, description, reference, values);
        }

        /// <summary>
        /// The pseudo columns the setting names for a table: "Table=Column" pairs separated by
        /// commas, '*' standing for any table or column.
        /// </summary>
        public static ItemList<PseudoColumnInfo> GetPseudoColumns(string setting, string table)
        {
            ItemList<PseudoColumnInfo> list = new ItemList<PseudoColumnInfo>();
            if (StringUtil2.IsNullOrEmpty(setting)) return list;
            foreach (string item in setting.Split(','))
            {
                int eq = item.IndexOf('=');
                if (eq <= 0) continue;
                string t = item.Substring(0, eq).Trim();
                if (t == "*" || StringUtil2.EqualsIgnoreCase(t, table)) list.Add(new PseudoColumnInfo(t, item.Substring(eq + 1).Trim()));
            }
            return list;
        }

        public static bool ContainsColumn(ItemList<PseudoColumnInfo> columns, string column)
        {
            return columns.Exists(c => c.Column == "*" || StringUtil2.EqualsIgnoreCase(c.Column, column));
        }
    }

    /// <summary>The type names of the engine's data types, as the schema and metadata write them.</summary>
    internal static class RSSTypes
    {
        public static string GetTypeName(int dataType)
        {
            switch (dataType)
            {
                case ColumnInfo.DATA_TYPE_BOOLEAN: return "boolean";
                case ColumnInfo.DATA_TYPE_INTEGER: return "int";
                case ColumnInfo.DATA_TYPE_BIGINT: return "long";
                case ColumnInfo.DATA_TYPE_DOUBLE: return "double";
                case ColumnInfo.DATA_TYPE_DECIMAL: return "decimal";
                case ColumnInfo.DATA_TYPE_TIMESTAMP: return "datetime";
                default: return "string";
            }
        }

        public static int GetDataType(string typeName)
        {
            switch ((typeName ?? "").ToLowerInvariant())
            {
                case "boolean": case "bool": return ColumnInfo.DATA_TYPE_BOOLEAN;
                case "int": case "integer": return ColumnInfo.DATA_TYPE_INTEGER;
                case "long": return ColumnInfo.DATA_TYPE_BIGINT;
                case "double": return ColumnInfo.DATA_TYPE_DOUBLE;
                case "decimal": case "currency": return ColumnInfo.DATA_TYPE_DECIMAL;
                case "date": case "datetime": return ColumnInfo.DATA_TYPE_TIMESTAMP;
                default: return ColumnInfo.DATA_TYPE_VARCHAR;
            }
        }
    }

    /// <summary>Items a listing of the data connection gives, which LIKE filters on their fields narrow.</summary>
    internal abstract class MetadataRows<T>
    {
        protected readonly List<T> items;

        protected MetadataRows(IEnumerable<T> items)
        {
            this.items = new List<T>(items ?? new T[0]);
        }

        protected abstract string GetField(T item, string field);

        /// <summary>Keeps the items whose field matches the pattern (kind 5: LIKE).</summary>
        public void AddFilter(int kind, string pattern, string field)
        {
            string regex = StringUtil2.ReplaceLikePatternToStandardPattern(pattern);
            items.RemoveAll(item => { string v = GetField(item, field); return v == null || !TextComparer.Like(v, regex); });
        }

        public int GetRows() => items.Count;
    }

    /// <summary>Tables or views of the data connection.</summary>
    internal class TableResultSet : MetadataRows<TableInfo>
    {
        public TableResultSet(IEnumerable<TableInfo> items) : base(items) { }

        public TableInfo GetTableInfo(int i) => items[i];

        /// <summary>Orders the tables by name.</summary>
        public void Sort() => items.Sort((a, b) => string.Compare(a.GetTableName(), b.GetTableName(), StringComparison.OrdinalIgnoreCase));

        protected override string GetField(TableInfo t, string field)
        {
            switch (field)
            {
                case "CatalogName": return t.GetCatalogName();
                case "SchemaName": return t.GetSchemaName();
                default: return t.GetTableName();
            }
        }
    }

    /// <summary>Indexes of the data connection.</summary>
    internal class IndexResultSet : MetadataRows<IndexInfo>
    {
        public IndexResultSet(IEnumerable<IndexInfo> items) : base(items) { }

        public IndexInfo GetIndexInfo(int i) => items[i];

        protected override string GetField(IndexInfo t, string field) => field == "SchemaName" ? t.GetSchemaName() : t.GetTableName();
    }

    /// <summary>Stored procedures of the data connection.</summary>
    internal class ProcResultSet : MetadataRows<SpInfo>
    {
        public ProcResultSet(IEnumerable<SpInfo> items) : base(items) { }

        public SpInfo GetSpInfo(int i) => items[i];

        protected override string GetField(SpInfo t, string field)
        {
            switch (field)
            {
                case "SchemaName": return t.GetSchemaName();
                case "ProcedureType": return t.GetProcedureType();
                default: return t.GetProcedureName();
            }
        }
    }

    /// <summary>Parameters of the data connection's stored procedures.</summary>
    internal class SpParameterResultSet : MetadataRows<SpParameterInfo>
    {
        public SpParameterResultSet(IEnumerable<SpParameterInfo> items) : base(items) { }

        public SpParameterInfo GetSpParameterInfo(int i) => items[i];

        protected override string GetField(SpParameterInfo t, string field)
        {
            switch (field)
            {
                case "SchemaName": return t.GetSchemaName();
                case "ProcedureName": return t.GetProcedureName();
                default: return t.GetParameterName();
            }
        }
    }

    /// <summary>Whether the column at a place is a key column.</summary>
    internal interface IKeySource
    {
        bool IsKeyColumn(int i);
    }

    /// <summary>The columns of a table, by place and by name, which LIKE filters on their names narrow.</summary>
    internal class IRowReader : MetadataRows<ColumnInfo>, IKeySource
    {
        public IRowReader() : base(null) { }

        public IRowReader(ColumnInfo[] columns) : base(columns) { }

        public ColumnInfo[] GetColumns() => items.ToArray();

        public ColumnInfo GetColumnInfo(int i) => items[i];

        public string GetColumnName(int i) => items[i].GetColumnName();

        public void AddColumn(ColumnInfo column) => items.Add(column);

        /// <summary>The place of a column by name (ignoring case), or -1.</summary>
        public int GetColumnIndex(string name, string table) => items.FindIndex(c => StringUtil2.EqualsIgnoreCase(c.GetColumnName(), name));

        public bool IsKeyColumn(int i) => items[i].GetIsKey();

        protected override string GetField(ColumnInfo t, string field)
        {
            switch (field)
            {
                case "SchemaName": return t.GetSchemaName();
                case "TableName": return t.GetTableName();
                default: return t.GetColumnName();
            }
        }
    }

    /// <summary>How the data connection lists tables.</summary>
    internal class TableSelectOptions
    {
        public bool DBExpandCatalogsSchemas;
        public bool isColumnMetadataSearch;
        public bool sortTablesList;
    }

    /// <summary>How the data connection lists columns.</summary>
    internal class SelectOptions
    {
        public bool includeExtraInfo;
        public bool useCache;
        public bool isColMetaPseudoColumnsIncluded;
        public bool isColMetaCallColumnStatusIncluded;
    }

    /// <summary>The last INSERT, UPDATE or DELETE of a connection: its table, result rows, batch and statement.</summary>
    internal class LastIdentityInfo
    {
        private readonly SqlTable table;
        private readonly ItemList<IConnectionSettings2> results;
        private readonly string batch;
        private readonly SqlParser parser;

        public LastIdentityInfo(SqlTable table, ItemList<IConnectionSettings2> results, string batch, SqlParser parser)
        {
            this.table = table;
            this.results = results;
            this.batch = batch;
            this.parser = parser;
        }

        public SqlTable GetTable() => table;
        public ItemList<IConnectionSettings2> GetResults() => results;
        public string GetBatch() => batch;
        public SqlParser GetParser() => parser;
    }

    /// <summary>Runs a query on a table of the connection through its data-access chain.</summary>
    internal class InternalQueryRunner
    {
        private readonly IQueryRequest connection;

        public InternalQueryRunner(IQueryRequest connection)
        {
            this.connection = connection;
        }

        public IResultSet Query(string table)
        {
            return connection.GetDbAccess().ExecuteQuery(new SQLQuery(SelectAll(new SqlTable(table)), (int)System.Data.CommandType.Text), new QueryParameterCollection(), 0);
        }

        /// <summary>SELECT * FROM the table.</summary>
        internal static SqlParser SelectAll(SqlTable table)
        {
            SqlSelectStatement all = new SqlSelectStatement();
            all.SetTable(table);
            SqlCollection<SqlColumn> star = new SqlCollection<SqlColumn>();
            star.Add(new SqlWildcardColumn());
            all.SetColumns(star);
            return new SqlParser(all);
        }
    }

    /// <summary>A point in time, written in a pattern given in the Java style.</summary>
    internal class TimeStamp
    {
        private readonly DateTimeOffset value;

        public TimeStamp(DateTimeOffset value)
        {
            this.value = value;
        }

        public string Format(string pattern) => value.ToString(ValueParser.ToNetFormat(pattern), CultureInfo.InvariantCulture);
    }

    /// <summary>A query a connection ran: its id, connection, text, start, whether it still runs and its rows.</summary>
    internal class SQLStats
    {
        public string id;
        public string connectionId;
        public string sql;
        public bool isRunning;
        public TimeStamp startTime;
        public long rows;
    }

    /// <summary>The queries the connections of the process ran (sys_querystats).</summary>
    internal static class QueryCache
    {
        private static readonly List<SQLStats> queries = new List<SQLStats>();
        private static int lastId;

        /// <summary>Keeps a query that starts running.</summary>
        public static SQLStats Start(string connectionId, string sql)
        {
            SQLStats stats = new SQLStats { connectionId = connectionId, sql = sql, isRunning = true, startTime = new TimeStamp(DateTimeOffset.Now) };
            lock (queries)
            {
                stats.id = (++lastId).ToString(CultureInfo.InvariantCulture);
                queries.Add(stats);
            }
            return stats;
        }

        /// <summary>Lets the queries of a connection that closes go.</summary>
        public static void Remove(string connectionId)
        {
            lock (queries)
            {
                queries.RemoveAll(s => s.connectionId == connectionId);
            }
        }

        /// <summary>The queries of a connection and with an id (null for any).</summary>
        public static List<SQLStats> GetById(string connectionId, string id)
        {
            lock (queries)
            {
                return queries.FindAll(s => (connectionId == null || s.connectionId == connectionId) && (id == null || s.id == id));
            }
        }
    }

    /// <summary>
    /// The REPLICATE jobs of a connection (sys_syncstatus). The feed is read-only and keeps no
    /// cache database to replicate to, so there are none.
    /// </summary>
    internal class ReplicateOperations
    {
        private ReplicateOperations() { }

        public static ReplicateOperations GetPendingOperations(IQueryRequest connection, string connectionId) => new ReplicateOperations();

        public void Filter(SqlReplicateStatement replicate) { }
        public bool Next() => false;
        public string GetId() => null;
        public string GetQuery() => null;
        public string Source() => null;
        public string Destination() => null;
        public string Option() => null;
        public TimeStamp ModTime() => null;
        public TimeStamp GetRunTime() => null;
        public long GetAffectedRows() => 0;
        public string GetInfo() => null;
        public string GetStatus() => null;
    }

    /// <summary>
    /// The connection properties the provider documents (sys_connection_props): one row each, by
    /// the columns Columns names.
    /// </summary>
    internal class PropertyMetadata
    {
        public static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };

        private ItemList<IConnectionSettings2> rows = new ItemList<IConnectionSettings2>();

        public int GetCount() => rows.Count;

        public IConnectionSettings2 GetRow(int i) => rows[i];

        public void AddRow(string[] values, string[] columns)
        {
            ConfigReader row = new ConfigReader();
            // A value not known yet (null) is left out, so that the row can take it later.
            for (int i = 0; i < columns.Length && i < values.Length; i++) if (values[i] != null) row.Push(columns[i], values[i]);
            rows.Add(row);
        }

        /// <summary>Orders the rows by name.</summary>
        public void Sort() => rows.Sort((a, b) => string.Compare(a.Get("Name"), b.Get("Name"), StringComparison.OrdinalIgnoreCase));

        public ItemList<IConnectionSettings2> ToRows() => rows;
    }

    /// <summary>What the provider says of itself: its documented properties, product values, operations and operators.</summary>
    internal sealed partial class ProviderInfo
    {
        /// <summary>The properties of the ADO.NET edition that are documented, from the property catalog.</summary>
        public static PropertyMetadata GetPropertyMetadata()
        {
            PropertyMetadata metadata = new PropertyMetadata();
            DriverPropertyCatalog catalog = new DriverPropertyCatalog("ado", false);
            string[] records = catalog.FirstSet;
            while (catalog.MoveNext())
            {
                // Name, label, default, values, help text, required, group, type, documented, two flags (session, sensitive), attributes.
                metadata.AddRow(new string[] { Name(catalog, records), catalog.ReadField4(), catalog.ReadField7(), catalog.ReadField3(), catalog.ReadField2(), catalog.ReadField6(),
                    catalog.ReadField5(), null, catalog.ReadField9(), catalog.ReadField10(), Name(catalog, records) }, PropertyMetadata.Columns);
            }
            return metadata;
        }

        /// <summary>The name of the current record: the field before the label.</summary>
        private static string Name(DriverPropertyCatalog catalog, string[] records)
        {
            string label = catalog.ReadField1();
            for (int i = 1; i < records.Length; i += 12) if (records[i] == label && records[i + 1] == catalog.ReadField2()) return records[i - 1];
            return label.Replace(" ", "");
        }

        /// <summary>
        /// A value of sys_information: the product, its version, the data source, where it is
        /// loaded from and the runtime it runs on. What the build does not know (license, help
        /// address, node, data sync values) is null.
        /// </summary>
        public static string GetDefaultValue(string name)
        {
            switch (name)
            {
                case "Product": return "RSS Data Provider";
                case "Version": return typeof(RSSConnection).Assembly.GetName().Version.ToString();
                case "Datasource": return "RSS";
                case "Location": return typeof(RSSConnection).Assembly.Location;
                case "Environment": return ".NET Framework " + Environment.Version;
                default: return null;
            }
        }

        /// <summary>The statements the provider runs.</summary>
        public static string GetSupportedOperations() => "SELECT";

        /// <summary>The operators a WHERE on the feed takes.</summary>
        public static string[] GetCachedNames() => new string[] { "=", "!=", "<>", ">", ">=", "<", "<=", "LIKE", "IN", "NOT IN", "IS NULL", "IS NOT NULL", "AND", "OR", "NOT" };
    }

    /// <summary>Reads the value a WHERE gives a column (column = value, or a LIKE pattern).</summary>
    internal static class CriteriaTools
    {
        /// <summary>
        /// The value side of the first comparison of the column in the criteria (joined by AND or
        /// OR); with likeOnly only a LIKE comparison counts, and its pattern is given as written.
        /// </summary>
        public static SqlExpression GetLikelySqlExpression(SqlConditionNode criteria, string name, bool likeOnly)
        {
            foreach (SqlCriteria c in Comparisons(criteria))
            {
                if (IsColumn(c.GetLeft(), name) && (!likeOnly || c.GetOperator() == ComparisonType.LIKE)) return c.GetRight();
            }
            return null;
        }

        /// <summary>The values an = or IN of the column in the criteria gives.</summary>
        public static SqlExpression[] GetSqlValueExpressions(SqlConditionNode criteria, string name)
        {
            List<SqlExpression> values = new List<SqlExpression>();
            foreach (SqlCriteria c in Comparisons(criteria))
            {
                if (!IsColumn(c.GetLeft(), name)) continue;
                if (c.GetOperator() == ComparisonType.EQUAL) values.Add(c.GetRight());
                else if (c.GetOperator() == ComparisonType.IN && c.GetRight() is SqlExpressionList) values.AddRange(((SqlExpressionList)c.GetRight()).GetExprList());
            }
            return values.ToArray();
        }

        /// <summary>The parameter of a name (with or without its @ or :), or null.</summary>
        public static QueryParameter GetParameter(QueryParameterCollection parameters, string name)
        {
            if (parameters == null || name == null) return null;
            foreach (QueryParameter p in parameters)
            {
                if (StringUtil2.EqualsIgnoreCase(p.GetName().TrimStart('@', ':'), name.TrimStart('@', ':'))) return p;
            }
            return null;
        }

        private static bool IsColumn(SqlExpression e, string name) => e is SqlGeneralColumn && StringUtil2.EqualsIgnoreCase(((SqlColumn)e).GetColumnName(), name);

        private static IEnumerable<SqlCriteria> Comparisons(SqlExpression e)
        {
            if (e is SqlCriteria)
            {
                yield return (SqlCriteria)e;
            }
            else if (e is SqlCondition)
            {
                foreach (SqlCriteria c in Comparisons(((SqlCondition)e).GetLeft())) yield return c;
                foreach (SqlCriteria c in Comparisons(((SqlCondition)e).GetRight())) yield return c;
            }
        }
    }

    /// <summary>Whether an expression is a parameter of the statement.</summary>
    internal static class ExpressionTools
    {
        public static bool IsParameter(SqlExpression e) => SqlValueExpression.IsParameter(e);
    }

    /// <summary>The fetch modes of a query: schema only (CommandBehavior.SchemaOnly).</summary>
    internal static class FetchOptions
    {
        public static bool IsSchemaOnly(int behavior) => (behavior & (int)System.Data.CommandBehavior.SchemaOnly) != 0;
    }

    /// <summary>The message of an error, with the messages of its causes.</summary>
    internal static class ErrorHandling
    {
        public static string GetErrorMessage(Exception e)
        {
            string message = StringUtil2.GetMessage(e);
            for (Exception inner = e.InnerException; inner != null; inner = inner.InnerException)
            {
                if (!message.Contains(inner.Message)) message += " " + inner.Message;
            }
            return message;
        }
    }

    /// <summary>
    /// Resolves the column references of a metadata query against the columns of its table (by
    /// lower-case table name).
    /// </summary>
    internal sealed class QueryAnalyzer
    {
        private ColumnMap<string, IRowReader> tables = new ColumnMap<string, IRowReader>();

        public QueryAnalyzer(IQueryRequest connection) { }

        public void Compute(SqlParser parser, ColumnMap<string, IRowReader> tableColumns)
        {
            tables = tableColumns;
        }

        /// <summary>Whether the table (or, unnamed, the query's one table) has the column.</summary>
        public bool HasColumn(string table, string column)
        {
            IRowReader columns = table == null ? null : tables.Get(table.ToLower());
            if (columns == null) foreach (KeyValuePair<string, IRowReader> t in tables) { columns = t.Value; break; }
            return columns == null || columns.GetColumnIndex(column, null) >= 0;
        }
    }

    /// <summary>
    /// Walks a metadata query and checks that each column it names is a column of the table; an
    /// unknown column fails the query.
    /// </summary>
    internal sealed class MetadataQueryVisitor : ISqlQueryVisitor
    {
        private readonly QueryAnalyzer analyzer;
        private readonly string table;

        public MetadataQueryVisitor(IQueryRequest connection, QueryAnalyzer analyzer, string catalog, string schema, string table, ColumnMap<string, IRowReader> tableColumns)
        {
            this.analyzer = analyzer;
            this.table = table;
        }

        public void Visit(SqlStatement statement) { }

        public void Visit(SqlTable table) { }

        public void Visit(SqlConditionNode condition) { }

        public void Visit(SqlColumn column)
        {
            if (column is SqlGeneralColumn && !(column is SqlWildcardColumn) && !analyzer.HasColumn(column.GetTableName() ?? table, column.GetColumnName()))
            {
                throw new FtpException("", MessageFormatter.Format("The column [{0}] does not exist in the table [{1}].", new object[] { column.GetColumnName(), table }));
            }
        }
    }

    /// <summary>The metadata tables answer a whole query themselves: the result is complete.</summary>
    internal sealed class MetadataEvaluationResult : IQueryEvaluationResult
    {
        private readonly SQLQuery query;

        public MetadataEvaluationResult(SQLQuery query) { this.query = query; }

        public ResultInfo GetResultInfo() => ResultInfo.Complete;

        public SQLQuery GetExecutableQuery() => query;

        public ODataProvider.ValueList<object> GetUnsupportedElements() => new ODataProvider.ValueList<object>();

        public ODataProvider.StringDictionary<OperationRank, ODataProvider.ValueList<object>> GetUnsupportedOperations() => new ODataProvider.StringDictionary<OperationRank, ODataProvider.ValueList<object>>();

        public ODataProvider.StringDictionary<object, object> GetExecutionTips() => new ODataProvider.StringDictionary<object, object>();
    }

    /// <summary>Marks the layer of a data-access chain that runs SQL in memory (SupportEnhancedSQL).</summary>
    internal interface RxOpenSqlStatement
    {
    }

    /// <summary>
    /// The rows of a metadata table as a query reads them: the columns it selects (of the table's
    /// columns) and its LIMIT.
    /// </summary>
    internal class RSSResultSet : FeedResultSet
    {
        public RSSResultSet(ItemList<IConnectionSettings2> rows, SqlQueryStatement statement, IQueryRequest connection, IRowReader columns)
            : base(Select(statement, columns ?? new IRowReader(connection.GetColumns(null, null, statement.GetTableName()))), Rows(rows, statement), connection, statement.GetTableName())
        {
        }

        private static List<FeedColumn> Select(SqlQueryStatement statement, IRowReader columns)
        {
            List<FeedColumn> all = new List<FeedColumn>();
            foreach (ColumnInfo c in columns.GetColumns())
            {
                FeedColumn column = new FeedColumn { Name = c.GetColumnName(), TypeName = c.GetDataTypeName() ?? RSSTypes.GetTypeName(c.GetDataType()), Size = c.GetColumnSize(), Description = c.GetDescription() };
                column.Type = FeedColumn.TypeOf(column.TypeName == "int" ? "integer" : column.TypeName);
                all.Add(column);
            }
            return Select(statement, all);
        }

        private static ItemList<ConfigReader> Rows(ItemList<IConnectionSettings2> rows, SqlQueryStatement statement)
        {
            ItemList<ConfigReader> list = new ItemList<ConfigReader>();
            foreach (IConnectionSettings2 row in rows) list.Add((ConfigReader)row);
            int limit = statement.GetLimit();
            if (limit >= 0 && list.Count > limit) list.RemoveRange(limit, list.Count - limit);
            return list;
        }
    }
}

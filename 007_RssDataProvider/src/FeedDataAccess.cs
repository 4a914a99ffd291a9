namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.CData.RSS;
    using EvdeFen.Sql;

    // The layers of the data-access chain that ProviderRegistry.CreateDataAccess builds over the
    // feed connection: LinqToRSSResources over NullCachingQueue (over TableMapper when
    // SupportEnhancedSQL is on) over MapCachingProperties.

    /// <summary>
    /// The bottom of the chain: the feed's metadata and the SELECT of the feed table, run by the
    /// registered feed procedures. The feed is read as it comes: the statement's columns and LIMIT
    /// only; what needs the rows processed (WHERE, ORDER BY, OFFSET) is refused here.
    /// </summary>
    internal class MapCachingProperties : ProxyIDataAccess
    {
        private readonly FeedConnection feed;

        public MapCachingProperties(IDataConnection connection, IDataAccess next) : base(connection, next)
        {
            feed = (FeedConnection)connection;
        }

        public override DbOption GetDbOption() => feed.GetDbOption();

        public override TableInfo[] GetTables(string catalog, string schema, string table) => feed.GetTables(catalog, schema, table);

        public override TableInfo[] GetViews(string catalog, string schema, string view) => feed.GetViews(catalog, schema, view);

        public override ColumnInfo[] GetColumns(string catalog, string schema, string table) => feed.GetColumns(catalog, schema, table);

        public override void TestConnection() => feed.Test();

        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
        {
            SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
            if (IsMetadataQuery(select))
            {
                return new MetadataDataAccess(connection).ExecuteQuery(sqlQuery, parameters, behavior);
            }
            if (select == null)
            {
                throw new NotSupportedException("The feed is read-only: only SELECT statements are supported.");
            }
            if (select.IsJoinQuery() || select.GetCriteria() != null || select.IsDistinct() || !IsEmpty(select.GetOrderBy())
                || !IsEmpty(select.GetGroupBy()) || select.GetOffset() > 0)
            {
                throw new NotSupportedException("Only SELECT columns FROM the feed table [LIMIT n] is supported (WHERE, ORDER BY and OFFSET with SupportEnhancedSQL).");
            }
            string table = select.GetTableName();
            if (!StringUtil2.EqualsIgnoreCase(table, feed.GetTableName()))
            {
                throw new RSSException("Table not found: " + table + ".");
            }
            List<FeedColumn> columns = FeedResultSet.Select(select, FeedColumn.Of(feed.GetColumns()));
            ItemList<ConfigReader> rows = (behavior & (int)CommandBehavior.SchemaOnly) != 0 ? new ItemList<ConfigReader>() : feed.GetFeed();
            int limit = select.GetLimit();
            if (limit >= 0 && rows.Count > limit) rows.RemoveRange(limit, rows.Count - limit);
            return new FeedResultSet(columns, rows, feed, table);
        }

        internal static bool IsEmpty<T>(SqlCollection<T> items) => items == null || items.Size() == 0;

        /// <summary>A query of a metadata table (sys_tables, sys_tablecolumns ...), which the metadata tables answer whole.</summary>
        internal static bool IsMetadataQuery(SqlQueryStatement select) => select != null && select.GetTableName() != null && select.GetTableName().StartsWith("sys_", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>The caching layer with no cache: every call goes on to the layer below.</summary>
    internal class NullCachingQueue : ProxyIDataAccess
    {
        public NullCachingQueue(IDataConnection connection, IDataAccess next) : base(connection, next) { }
    }

    /// <summary>The top layer of the chain: every call goes on to the layer below.</summary>
    internal class LinqToRSSResources : ProxyIDataAccess
    {
        public LinqToRSSResources(IDataConnection connection, IDataAccess next) : base(connection, next) { }
    }

    /// <summary>
    /// The in-memory layer of SupportEnhancedSQL: a SELECT with a WHERE, an ORDER BY, an OFFSET,
    /// a join, GROUP BY, DISTINCT or a computed or aliased item runs in memory (the engine's
    /// SqlMemoryQuery) over all the rows of each table read from the layer below; its rows are
    /// given as the feed's rows, each value under its column's name as text. Other statements,
    /// and those of the metadata tables, go on to the layer below.
    /// </summary>
    internal class TableMapper : ProxyIDataAccess, RxOpenSqlStatement
    {
        public TableMapper(IDataConnection connection, IDataAccess next) : base(connection, next) { }

        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
        {
            SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
            if (!(select is SqlSelectStatement) || MapCachingProperties.IsMetadataQuery(select)
                || (!SqlMemoryQuery.IsEnhanced(select) && select.GetCriteria() == null && MapCachingProperties.IsEmpty(select.GetOrderBy()) && select.GetOffset() <= 0))
            {
                return base.ExecuteQuery(sqlQuery, parameters, behavior);
            }
            IResultSet result = new SqlMemoryQuery(next, false, false).ExecuteQuery(sqlQuery, parameters, behavior);
            List<FeedColumn> columns = new List<FeedColumn>();
            foreach (ColumnInfo c in result.GetMetadata())
            {
                FeedColumn column = new FeedColumn { Name = c.GetColumnAlias(), TypeName = c.GetDataTypeName(), Size = c.GetColumnSize(), IsKey = c.GetIsKey(), Description = c.GetDescription() };
                column.Type = FeedColumn.TypeOf(column.TypeName == "decimal" ? "currency" : column.TypeName);
                columns.Add(column);
            }
            ItemList<ConfigReader> rows = new ItemList<ConfigReader>();
            while (result.Next())
            {
                ConfigReader row = new ConfigReader();
                for (int i = 0; i < columns.Count; i++)
                {
                    object value = result.GetValue(i);
                    row.Push(columns[i].Name, value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
                }
                rows.Add(row);
            }
            return new FeedResultSet(columns, rows, connection, select.GetTableName());
        }
    }

    /// <summary>Rows of the feed table read by a query: its columns and its items.</summary>
    internal class FeedResultSet : IResultSet
    {
        private readonly List<FeedColumn> columns;
        private readonly ItemList<ConfigReader> rows;
        private readonly ColumnInfo[] metadata;
        private int position = -1;

        public FeedResultSet(List<FeedColumn> columns, ItemList<ConfigReader> rows, IDataConnection connection, string table)
        {
            this.columns = columns;
            this.rows = rows;
            metadata = Describe(columns, connection, table);
        }

        internal List<FeedColumn> Columns => columns;

        internal ItemList<ConfigReader> Rows => rows;

        /// <summary>The columns a SELECT names (all of them for *); a computed or aliased column is refused.</summary>
        internal static List<FeedColumn> Select(SqlQueryStatement select, List<FeedColumn> all)
        {
            List<FeedColumn> selected = new List<FeedColumn>();
            foreach (SqlColumn column in select.GetColumns())
            {
                if (column is SqlWildcardColumn)
                {
                    return all;
                }
                if (!(column is SqlGeneralColumn) || column.GetValueExpr() != null || column.HasAlias())
                {
                    throw new NotSupportedException("Only column names and * can be selected.");
                }
                FeedColumn c = all.Find(x => string.Equals(x.Name, column.GetColumnName(), StringComparison.OrdinalIgnoreCase));
                if (c == null) throw new RSSException("Column not found: " + column.GetColumnName() + ".");
                selected.Add(c);
            }
            return selected;
        }

        /// <summary>The columns as the engine describes them.</summary>
        internal static ColumnInfo[] Describe(List<FeedColumn> columns, IDataConnection connection, string table)
        {
            ColumnInfo[] infos = new ColumnInfo[columns.Count];
            for (int i = 0; i < columns.Count; i++)
            {
                FeedColumn c = columns[i];
                infos[i] = new ColumnInfo(i + 1, null, connection.GetCatalogName(), connection.GetSchemaName(), table, c.Name, DataType(c.Type), c.Size, 0, 0, c.TypeName,
                    false, false, false, !c.IsKey, true, c.IsKey, false, c.Description, null, null);
            }
            return infos;
        }

        private static int DataType(Type type)
        {
            if (type == typeof(int)) return ColumnInfo.DATA_TYPE_INTEGER;
            if (type == typeof(long)) return ColumnInfo.DATA_TYPE_BIGINT;
            if (type == typeof(double)) return ColumnInfo.DATA_TYPE_DOUBLE;
            if (type == typeof(decimal)) return ColumnInfo.DATA_TYPE_DECIMAL;
            if (type == typeof(bool)) return ColumnInfo.DATA_TYPE_BOOLEAN;
            if (type == typeof(DateTime)) return ColumnInfo.DATA_TYPE_TIMESTAMP;
            return ColumnInfo.DATA_TYPE_VARCHAR;
        }

        public bool Next()
        {
            if (position < rows.Count) position++;
            return position < rows.Count;
        }

        public bool Previous()
        {
            if (position >= 0) position--;
            return position >= 0;
        }

        public bool Absolute(int row)
        {
            position = Math.Max(-1, Math.Min(row, rows.Count));
            return position >= 0 && position < rows.Count;
        }

        public void Close() { position = rows.Count; }

        public ColumnInfo[] GetMetadata() => metadata;

        /// <summary>The text of a column in the current row (null when the item lacks it).</summary>
        public object GetValue(int colIndex) => rows[position].Get(columns[colIndex].Name);

        public object GetValue(int colIndex, int dataType) => GetValue(colIndex);

        public int GetColumnCount() => columns.Count;

        public int GetRowsAffected() => -1;

        public void AddNextPageWatcher(INextPageWatcher watcher) { }
    }
}

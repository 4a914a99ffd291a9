// What the page iterators (SimplePageIterator, MirorelPageIterator) read through, written from their
// calls: the query context (a connection), the iterator base, the query factory that runs a SQL
// statement through the connection's data-access chain or an operation through its context, and
// the page reader over the rows either gives.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using EvdeFen.Sql;

    /// <summary>The connection a page iterator's queries run on.</summary>
    internal class QueryContext
    {
        private readonly IQueryRequest connection;

        public QueryContext(IQueryRequest connection)
        {
            this.connection = connection;
        }

        public IQueryRequest GetConnection() => connection;
    }

    /// <summary>Who reads pages from a page reader.</summary>
    internal interface PageListener
    {
    }

    /// <summary>A page listener that is also told of the reader's pages (setResultSetClient).</summary>
    internal interface PageObserver : PageListener
    {
    }

    /// <summary>A parsed SQL statement a page reader runs (the page iterators' use of the name).</summary>
    internal sealed partial class ProviderInfo
    {
        public readonly SqlParser Query;

        public ProviderInfo(SqlParser query)
        {
            Query = query;
        }
    }

    /// <summary>The connection's options as a page iterator reads them.</summary>
    internal sealed class ConfigParameters
    {
        private readonly IQueryRequest connection;

        public ConfigParameters(IQueryRequest connection)
        {
            this.connection = connection;
        }

        /// <summary>The option's number, or the default when it is not set or not a number.</summary>
        public long resolveLongOverride(DbOptions option, long defaultValue)
        {
            long value;
            string text = connection == null ? null : connection.GetConfigAsString(option, null);
            return long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : defaultValue;
        }
    }

    /// <summary>
    /// Reads one query (a SQL text or an operation, servicesObj) page by page: Prepare builds the
    /// reader, ReadPages gives the rows of the current page.
    /// </summary>
    internal abstract class PageIteratorBase
    {
        protected internal readonly QueryContext _iMeta;
        protected internal readonly IDataConnection _connection;
        protected internal readonly ConfigSource config;
        protected internal readonly object servicesObj;
        protected internal readonly ColumnMap parameters;

        protected PageIteratorBase(QueryContext iMeta, ConfigSource config, object sqlObj, ColumnMap parameters)
        {
            _iMeta = iMeta;
            _connection = iMeta == null ? null : iMeta.GetConnection();
            this.config = config;
            servicesObj = sqlObj;
            this.parameters = parameters;
        }

        public abstract void Prepare();

        public abstract ItemList<ConfigReader> ReadPages();

        protected internal ConfigParameters getConfigParameter() => new ConfigParameters(_iMeta == null ? null : _iMeta.GetConnection());
    }

    /// <summary>
    /// The rows of a query in pages: next moves to the next row of the page (false at the end of the
    /// rows or of the page), getHasMorePages whether the page is full and rows remain, getDataBean
    /// the row. The page size (setPageSize) is unlimited when not positive.
    /// </summary>
    internal sealed class PageReader
    {
        private readonly List<ConfigReader> rows;
        private int position = -1;
        private int inPage;
        private long pageSize = -1;
        private int cachePageCount = 1;
        private int fetchSize = -1;
        private PageObserver client;

        public PageReader(List<ConfigReader> rows)
        {
            this.rows = rows;
        }

        public void setPageSize(long size) => pageSize = size;

        public void setCachePageCount(int count) => cachePageCount = count;

        public void setFetchSize(int size) => fetchSize = size;

        public void setResultSetClient(PageObserver observer) => client = observer;

        public bool getHasMorePages() => pageSize > 0 && inPage >= pageSize && position + 1 < rows.Count;

        /// <summary>Moves to the next row (the argument, a wait in milliseconds, is not needed: the rows are read).</summary>
        public bool next(int timeout)
        {
            if (getHasMorePages() || position + 1 >= rows.Count) return false;
            position++;
            inPage++;
            return true;
        }

        public ConfigReader getDataBean() => rows[position];
    }

    internal static class QueryFactory
    {
        /// <summary>The parsed statement, or null when the text is no statement that parses.</summary>
        public static ProviderInfo parse(string sql)
        {
            if (string.IsNullOrWhiteSpace(sql)) return null;
            SqlParser parser = SqlParser.Parse(sql);
            return parser.failedParseException == null ? new ProviderInfo(parser) : null;
        }

        /// <summary>Runs the statement through the connection's data-access chain (the parameters by name).</summary>
        public static PageReader constructQueryResultSet(QueryContext context, ProviderInfo statement, ColumnMap parameters, PageListener listener)
        {
            QueryParameterCollection values = new QueryParameterCollection();
            foreach (KeyValuePair<object, object> p in parameters)
            {
                values.Add(new QueryParameter(Convert.ToString(p.Key, CultureInfo.InvariantCulture), p.Value));
            }
            IResultSet result = context.GetConnection().GetDbAccess().ExecuteQuery(new SQLQuery(statement.Query, 1), values, 0);
            List<ConfigReader> rows = new List<ConfigReader>();
            try
            {
                ColumnInfo[] columns = result.GetMetadata();
                while (result.Next())
                {
                    ConfigReader row = new ConfigReader();
                    for (int i = 0; i < columns.Length; i++)
                    {
                        object value = result.GetValue(i);
                        row.Push(columns[i].GetColumnName(), value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture));
                    }
                    rows.Add(row);
                }
            }
            finally
            {
                result.Close();
            }
            return new PageReader(rows);
        }

        /// <summary>Runs the operation with the parameters as its inputs; the rows it pushes are the pages' rows.</summary>
        public static PageReader constructQueryResultSet(QueryContext context, IOperation operation, ColumnMap parameters, PageListener listener)
        {
            ConfigReader inputs = new ConfigReader();
            foreach (KeyValuePair<object, object> p in parameters)
            {
                inputs.Push(Convert.ToString(p.Key, CultureInfo.InvariantCulture), p.Value == null ? null : Convert.ToString(p.Value, CultureInfo.InvariantCulture));
            }
            RowCollector rows = new RowCollector();
            operation.Execute(new ConfigSource(ConfigSource.WithDefaults(operation, inputs), rows));
            return new PageReader(rows.Rows);
        }

        private sealed class RowCollector : IResultSink
        {
            public readonly List<ConfigReader> Rows = new List<ConfigReader>();

            public void AddRow(ConfigReader row) => Rows.Add(row);
        }
    }

    internal static class ErrorFactory
    {
        public static Exception Create(string code, string message, object[] args)
        {
            return new FtpException(code, args == null || args.Length == 0 ? message : string.Format(CultureInfo.InvariantCulture, message, args));
        }

        public static Exception Wrap(string code, string message, Exception inner, object[] args)
        {
            return new FtpException(code, (args == null || args.Length == 0 ? message : string.Format(CultureInfo.InvariantCulture, message, args)) + " " + inner.Message, inner);
        }
    }
}

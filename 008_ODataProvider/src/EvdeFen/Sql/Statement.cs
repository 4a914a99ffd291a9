using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace EvdeFen.Sql
{
    /// <summary>How a connection reports dates: as the source gives them, or in local or UTC time.</summary>
    public enum TimeZoneOption
    {
        Default,
        Local,
        Utc
    }

    /// <summary>The time zone settings a connection keeps for its commands.</summary>
    public class TimeZoneSettings
    {
        public bool m_timeZoneAware;
    }

    /// <summary>
    /// A provider connection as its commands see it: the data connection, the data access chain
    /// statements run through, and whether it is open.
    /// </summary>
    public class Connection
    {
        public TimeZoneSettings m_settings = new TimeZoneSettings();

        protected IDataConnection dataConnection;
        protected IDataAccess dataAccess;
        private readonly TimeZoneOption _timeZoneOption;
        private bool _open;

        public Connection(TimeZoneOption timeZoneOption) : this(null, null, timeZoneOption)
        {
        }

        public Connection(IDataConnection dataConnection, IDataAccess dataAccess, TimeZoneOption timeZoneOption)
        {
            this.dataConnection = dataConnection;
            this.dataAccess = dataAccess;
            _timeZoneOption = timeZoneOption;
        }

        public IDataConnection GetDataConnection()
        {
            return dataConnection;
        }

        /// <summary>The first data access of the chain statements run through.</summary>
        public IDataAccess GetInnerDataAccess()
        {
            return dataAccess;
        }

        public void SetInnerDataAccess(IDataAccess dataAccess)
        {
            this.dataAccess = dataAccess;
        }

        public TimeZoneOption GetTimeZoneOption()
        {
            return _timeZoneOption;
        }

        public virtual bool IsOpen()
        {
            return _open;
        }

        public virtual void Open()
        {
            if (dataAccess == null)
                throw ErrorBuilder.Build(500, "The connection has no data access to open.");
            dataAccess.Connect();
            _open = true;
        }

        public virtual void Close()
        {
            if (_open && dataAccess != null)
                dataAccess.Disconnect();
            _open = false;
        }

        public virtual StatementFactory GetStatementFactory()
        {
            return new StatementFactory();
        }
    }

    /// <summary>The connection a command uses before its own is open: no data access, never open.</summary>
    public class DefaultConnection : Connection
    {
        public DefaultConnection(TimeZoneOption timeZoneOption) : base(timeZoneOption)
        {
        }
    }

    /// <summary>Makes the statement a command runs from its command type and text.</summary>
    public class StatementFactory
    {
        /// <summary>commandType 4 (stored procedure) takes the text as the procedure's name.</summary>
        public virtual Statement CreateStatement(Connection connection, int commandType, string commandText)
        {
            string text = commandText ?? "";
            if (commandType == (int)CommandType.StoredProcedure && !text.TrimStart().StartsWith("EXEC", StringComparison.OrdinalIgnoreCase))
            {
                SqlParser parsed = SqlParser.Parse("EXEC " + text);
                return new Statement(connection, commandType, new SqlParser(commandText, parsed.GetStatement(), parsed.GetStatementType()));
            }
            return new Statement(connection, commandType, SqlParser.Parse(text));
        }
    }

    /// <summary>
    /// One statement a command runs: the parsed query, its command type and behavior, run through
    /// the connection's data access chain.
    /// </summary>
    public class Statement
    {
        /// <summary>GetConnectionBehavior bits: the connection must be opened; commit before running.</summary>
        public const int CONNECTION_OPEN = 2;
        public const int CONNECTION_COMMIT = 4;

        private Connection _connection;
        private SqlParser _query;
        private int _commandType;
        private int _commandBehavior;
        private bool _prepareOnly;
        private bool _prepared;
        private IResultSet _result;

        public Statement(Connection connection, int commandType, SqlParser query)
        {
            _connection = connection;
            _commandType = commandType;
            _query = query;
        }

        public Connection GetConnection()
        {
            return _connection;
        }

        public void SetConnection(Connection connection)
        {
            _connection = connection;
        }

        public SqlParser GetQuery()
        {
            return _query;
        }

        public void SetQuery(SqlParser query)
        {
            _query = query;
        }

        public int GetCommandType()
        {
            return _commandType;
        }

        public void SetCommandType(int commandType)
        {
            _commandType = commandType;
        }

        public void SetCommandBehavior(int commandBehavior)
        {
            _commandBehavior = commandBehavior;
        }

        /// <summary>The table a query reads, which names the reader's table; null for other statements.</summary>
        public SqlTable GetCursor()
        {
            return _query == null || _query.GetSelect() == null ? null : _query.GetSelect().GetTable();
        }

        /// <summary>Every statement needs its connection open.</summary>
        public int GetConnectionBehavior()
        {
            return CONNECTION_OPEN;
        }

        public void SetPrepareOnly()
        {
            _prepareOnly = true;
        }

        public void Prepare()
        {
            _prepared = true;
        }

        public bool IsPrepared()
        {
            return _prepared;
        }

        /// <summary>
        /// Runs the statement through the connection's data access with the parameters; a
        /// statement that failed to parse throws its parse error.
        /// </summary>
        public IResultSet ExecuteResultSet(QueryParameterCollection parameters)
        {
            if (_query == null)
                throw ErrorBuilder.Build(500, "The command has no statement.");
            if (_query.failedParseException != null)
                throw _query.failedParseException;
            IDataAccess access = _connection == null ? null : _connection.GetInnerDataAccess();
            if (access == null)
                throw ErrorBuilder.Build(500, "The connection is not open.");
            SQLQuery query = new SQLQuery(_query, _commandType);
            Close();
            _result = _prepareOnly ? access.PrepareQuery(query) : access.ExecuteQuery(query, parameters ?? new QueryParameterCollection(), _commandBehavior);
            _prepareOnly = false;
            return _result;
        }

        /// <summary>The result a reader still reads from (a query's), or null.</summary>
        public object DataRetrievalObject()
        {
            return _query != null && _query.GetSelect() != null ? _result : null;
        }

        public void Close()
        {
            if (_result != null)
                _result.Close();
            _result = null;
        }
    }

    /// <summary>
    /// The base of a provider's command: the DbCommand it is, and what the statement layer asks of
    /// it, its parsed statements and its parameters.
    /// </summary>
    public abstract class DbCommandBase : DbCommand
    {
        /// <summary>The reader the command returned last, closed before the next one opens.</summary>
        protected DbDataReader Reader { get; set; }

        internal abstract SqlParser GetSqlParser(string commandText);

        internal abstract QueryParameterCollection DeriveParameters();
    }

    /// <summary>A bounded cache that forgets the entry used longest ago.</summary>
    public class ConcurrentLRUCache<TKey, TValue>
    {
        private readonly int _capacity;
        private readonly Dictionary<TKey, LinkedListNode<KeyValuePair<TKey, TValue>>> _map = new Dictionary<TKey, LinkedListNode<KeyValuePair<TKey, TValue>>>();
        private readonly LinkedList<KeyValuePair<TKey, TValue>> _order = new LinkedList<KeyValuePair<TKey, TValue>>();

        public ConcurrentLRUCache() : this(100)
        {
        }

        public ConcurrentLRUCache(int capacity)
        {
            _capacity = capacity;
        }

        public bool ContainsKey(TKey key)
        {
            lock (_map)
                return _map.ContainsKey(key);
        }

        public TValue Get(TKey key)
        {
            lock (_map)
            {
                LinkedListNode<KeyValuePair<TKey, TValue>> node;
                if (!_map.TryGetValue(key, out node))
                    return default(TValue);
                _order.Remove(node);
                _order.AddFirst(node);
                return node.Value.Value;
            }
        }

        public void Put(TKey key, TValue value)
        {
            lock (_map)
            {
                LinkedListNode<KeyValuePair<TKey, TValue>> node;
                if (_map.TryGetValue(key, out node))
                    _order.Remove(node);
                node = _order.AddFirst(new KeyValuePair<TKey, TValue>(key, value));
                _map[key] = node;
                if (_map.Count > _capacity)
                {
                    _map.Remove(_order.Last.Value.Key);
                    _order.RemoveLast();
                }
            }
        }

        public int Size()
        {
            lock (_map)
                return _map.Count;
        }
    }

    /// <summary>A date a command passes as a parameter value: the day, or the day and time, in ISO form.</summary>
    public sealed class Date : IFormattable
    {
        private readonly DateTime _value;

        public Date(DateTime value)
        {
            _value = value;
        }

        public Date(long ticks)
        {
            _value = new DateTime(ticks);
        }

        public DateTime GetValue()
        {
            return _value;
        }

        public string ToString(string format, IFormatProvider provider)
        {
            return _value.ToString(format ?? (_value.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : "yyyy-MM-dd'T'HH:mm:ss.fff"), provider);
        }

        public override string ToString()
        {
            return ToString(null, System.Globalization.CultureInfo.InvariantCulture);
        }
    }

    /// <summary>ADO.NET conversions commands need.</summary>
    public static class Data
    {
        public static int ToCommandBehavior(CommandBehavior behavior)
        {
            return (int)behavior;
        }

        public static DbType ToDbType(Type type)
        {
            if (type == null)
                return DbType.Object;
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Boolean:
                    return DbType.Boolean;
                case TypeCode.Byte:
                    return DbType.Byte;
                case TypeCode.SByte:
                    return DbType.SByte;
                case TypeCode.Int16:
                    return DbType.Int16;
                case TypeCode.UInt16:
                    return DbType.UInt16;
                case TypeCode.Int32:
                    return DbType.Int32;
                case TypeCode.UInt32:
                    return DbType.UInt32;
                case TypeCode.Int64:
                    return DbType.Int64;
                case TypeCode.UInt64:
                    return DbType.UInt64;
                case TypeCode.Single:
                    return DbType.Single;
                case TypeCode.Double:
                    return DbType.Double;
                case TypeCode.Decimal:
                    return DbType.Decimal;
                case TypeCode.DateTime:
                    return DbType.DateTime;
                case TypeCode.String:
                case TypeCode.Char:
                    return DbType.String;
            }
            if (type == typeof(byte[]))
                return DbType.Binary;
            if (type == typeof(Guid))
                return DbType.Guid;
            if (type == typeof(TimeSpan))
                return DbType.Time;
            if (type == typeof(DateTimeOffset))
                return DbType.DateTimeOffset;
            return DbType.Object;
        }
    }

    /// <summary>Texts the statement layer names.</summary>
    public static class Resources
    {
        public const string DefaultTableName = "Table";
    }

    /// <summary>The collection names of GetSchema that commands ask for.</summary>
    public static class SchemaNames
    {
        public const string Tables = "Tables";
        public const string Columns = "Columns";
        public const string Procedures = "Procedures";
        public const string ProcedureParameters = "ProcedureParameters";
    }

    /// <summary>The options of the provider in use, as its commands read them.</summary>
    public static class DbOptionsProvider
    {
        private static DbOptionBuilder _current = new DbOptionBuilder();

        public static DbOptionBuilder Current
        {
            get { return _current; }
            set { _current = value ?? new DbOptionBuilder(); }
        }
    }
}

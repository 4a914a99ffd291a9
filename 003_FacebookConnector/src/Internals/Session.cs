using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Text;
using System.Data.CData.Facebook;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>
	/// The settings of a connection by normalized name (FacebookConnection.connectionProperties):
	/// the values set through SetConnectionProperty and those taken from the connection string.
	/// </summary>
	internal sealed class ConnectionProperties
	{
		private readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		public bool ContainsKey(string name)
		{
			return values.ContainsKey(name);
		}

		public void Set(string name, object value)
		{
			values[name] = value;
		}

		public IEnumerable<KeyValuePair<string, object>> Pairs()
		{
			return values;
		}
	}

	/// <summary>
	/// The base of the public connection: the raw connection string, the settings taken from it,
	/// the session that runs the statements, opening, closing, the connection test, transactions and
	/// the schema collections.
	/// </summary>
	public abstract class ConnectionBase : DbConnection
	{
		public delegate void LogEventHandler(object sender, string message);

		internal string connectionStringValue;
		internal ConnectionSession session;
		internal ConnectionProperties connectionProperties = new ConnectionProperties();
		internal LogEventHandler logHandler;
		internal SyncTransformEventHandler syncTransformSchemaHandler;
		internal SyncTransformEventHandler syncTransformRowHandler;

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract ConnectionSession DataConnection { get; }
		internal abstract void Initialize();

		internal ConnectionSession GetSession()
		{
			return session;
		}

		internal System.Data.CData.Facebook.StatementFactory GetStatementFactory()
		{
			return DataConnection.GetStatementFactory();
		}

		internal AdoStatement CreateStatement(int commandType, string commandText)
		{
			return GetStatementFactory().CreateStatement(DataConnection, commandType, commandText);
		}

		public override void Open()
		{
			ConnectionSession connection = DataConnection;
			if (logHandler != null)
			{
				connection.SetListener(delegate (int level, string message) { LogEventHandler h = logHandler; if (h != null) h(this, message); });
			}
			connection.Open();
		}

		public override void Close()
		{
			if (session != null)
			{
				session.Close();
			}
		}

		/// <summary>Drops the session, so the next use starts from the connection string again.</summary>
		internal void ResetSession()
		{
			Close();
			session = null;
			connectionProperties = new ConnectionProperties();
		}

		internal void CommitTransaction()
		{
			DataConnection.GetNext().CommitTransaction();
		}

		internal void RollbackTransaction()
		{
			DataConnection.GetNext().RollbackTransaction();
		}

		/// <summary>Opens the connection when needed and asks the data source whether it answers.</summary>
		internal void VerifyConnection()
		{
			if (State != ConnectionState.Open)
			{
				Open();
			}
			DataConnection.GetNext().TestConnection();
		}

		/// <summary>The settings in force, by name.</summary>
		internal Hashtable BuildLastResult()
		{
			Hashtable result = new Hashtable();
			foreach (string name in DataConnection.ListConnectionPropertyNames())
			{
				result[name] = DataConnection.GetConnectionProperty(name);
			}
			return result;
		}

		/// <summary>Sets the name=value pairs of a configuration text on the connection and returns them as set.</summary>
		internal string ApplyConfig(ConfigReader config)
		{
			ConnectionStringComposer written = new ConnectionStringComposer();
			foreach (ConnectionStringPair pair in config.Pairs)
			{
				connectionProperties.Set(Strings.NormalizeName(pair.Key), pair.Value);
				if (session != null)
				{
					session.SetConnectionProperty(Strings.NormalizeName(pair.Key), pair.Value);
				}
				written.Append(pair.Key, pair.Value);
			}
			return written.Build();
		}

		/// <summary>The schema collections: MetaDataCollections, Tables, Columns, Procedures, ProcedureParameters.</summary>
		internal DataTable LoadSchema(string collection, string[] restrictions)
		{
			ConnectionSession connection = DataConnection;
			string r0 = Restriction(restrictions, 0), r1 = Restriction(restrictions, 1), r2 = Restriction(restrictions, 2);
			DataTable table = new DataTable(collection);
			if (Strings.EqualsIgnoreCase(collection, SchemaCollectionNames.MetaDataCollections))
			{
				table.Columns.Add("CollectionName"); table.Columns.Add("NumberOfRestrictions", typeof(int)); table.Columns.Add("NumberOfIdentifierParts", typeof(int));
				foreach (string name in new string[] { SchemaCollectionNames.MetaDataCollections, SchemaCollectionNames.Tables, SchemaCollectionNames.Columns, SchemaCollectionNames.Procedures, SchemaCollectionNames.ProcedureParameters })
				{
					table.Rows.Add(name, name == SchemaCollectionNames.MetaDataCollections ? 0 : 3, 3);
				}
			}
			else if (Strings.EqualsIgnoreCase(collection, SchemaCollectionNames.Tables))
			{
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("TABLE_TYPE"); table.Columns.Add("DESCRIPTION");
				foreach (TableInfo t in connection.GetTables(r0, r1, r2))
				{
					table.Rows.Add(t.GetCatalogName(), t.GetSchemaName(), t.GetTableName(), t.GetTableType(), t.GetDescription());
				}
			}
			else if (Strings.EqualsIgnoreCase(collection, SchemaCollectionNames.Columns))
			{
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("COLUMN_NAME");
				table.Columns.Add("DATA_TYPE"); table.Columns.Add("ORDINAL_POSITION", typeof(int)); table.Columns.Add("IS_NULLABLE", typeof(bool)); table.Columns.Add("IS_KEY", typeof(bool)); table.Columns.Add("DESCRIPTION");
				foreach (global::EvdeFen.Sql.ColumnInfo c in connection.GetColumns(r0, r1, r2))
				{
					table.Rows.Add(c.GetCatalogName(), c.GetSchemaName(), c.GetTableName(), c.GetColumnName(), c.GetDataTypeName(), c.GetOrdinal(), c.GetIsNullable(), c.GetIsKey(), c.GetDescription());
				}
			}
			else if (Strings.EqualsIgnoreCase(collection, SchemaCollectionNames.Procedures))
			{
				table.Columns.Add("SPECIFIC_CATALOG"); table.Columns.Add("SPECIFIC_SCHEMA"); table.Columns.Add("SPECIFIC_NAME");
				foreach (SpInfo p in connection.GetProcedures(r0, r1, r2))
				{
					table.Rows.Add(p.GetCatalogName(), p.GetSchemaName(), p.GetProcedureName());
				}
			}
			else if (Strings.EqualsIgnoreCase(collection, SchemaCollectionNames.ProcedureParameters))
			{
				table.Columns.Add("PARAMETER_NAME"); table.Columns.Add("DATA_TYPE", typeof(Type)); table.Columns.Add("PARAMETER_MODE");
				foreach (SpParameterInfo p in connection.GetProcedureParameters(null, null, r0 ?? r2))
				{
					table.Rows.Add(p.GetParameterName(), typeof(string), p.GetParamType() == 2 ? "INOUT" : p.GetParamType() == 4 || p.GetParamType() == 5 ? "OUT" : "IN");
				}
			}
			else
			{
				throw ErrorMessages.CreateExceptionWithText(500, MessageFormatter.Format("The requested collection ({0}) is not defined.", new object[] { collection }));
			}
			return table;
		}

		private static string Restriction(string[] restrictions, int i)
		{
			return restrictions != null && i < restrictions.Length ? restrictions[i] : null;
		}
	}

	/// <summary>The base of the public command: the reader it gave last, and the statement's parser and parameters.</summary>
	public abstract class ProviderCommandBase : DbCommand
	{
		internal DbDataReader CurrentReader;
		internal abstract SqlParser GetSqlParser(string commandText);
		internal abstract QueryParameterCollection DeriveParameters();
	}

	internal delegate void SessionListener(int level, string message);

	/// <summary>
	/// The session under a public connection: the engine connection with its settings (names
	/// without case), the data access chain statements run through (ConnectorConfiguration), the
	/// row limit and the log listener. It is the IDataConnection the data access layers get.
	/// </summary>
	internal partial class ConnectionSession : Connection, IDataConnection
	{
		private readonly Dictionary<string, string> properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private SessionListener listener;
		private SchemaSource schemaSource;
		private int isolationLevel;
		private bool connected;
		public int RowLimit = -1;
		public readonly string FrameworkName;
		public readonly SessionSettings Properties = new SessionSettings();
		private IDataTypeExtension typeExtension;

		public ConnectionSession(string frameworkName) : base(TimeZoneOption.Default)
		{
			FrameworkName = frameworkName;
			dataConnection = this;
		}

		/// <summary>Takes the connection's settings.</summary>
		public void Configure(ConnectionProperties values)
		{
			foreach (KeyValuePair<string, object> pair in values.Pairs())
			{
				properties[Strings.NormalizeName(pair.Key)] = pair.Value == null ? null : Convert.ToString(pair.Value, CultureInfo.InvariantCulture);
			}
			Properties.UseLocalTime = Strings.EqualsIgnoreCase(GetConnectionProperty("uselocaltime"), "true");
			connected = true;
		}

		/// <summary>The type extension readers hand values to (none unless one is set).</summary>
		public IDataTypeExtension GetTypeExtension()
		{
			return typeExtension;
		}

		/// <summary>Whether the session holds a connection's settings (the shared default one does not).</summary>
		public bool IsConnected()
		{
			return connected;
		}

		/// <summary>The first data access of the chain, made on first use.</summary>
		public IDataAccess GetNext()
		{
			if (GetInnerDataAccess() == null && connected)
			{
				SetInnerDataAccess(CreateDataAccess());
			}
			return GetInnerDataAccess();
		}

		/// <summary>The data access chain of the provider, with the metadata tables in front of it.</summary>
		protected virtual IDataAccess CreateDataAccess()
		{
			return new MetadataTablesAccess(this, ConnectorConfiguration.CreateDataAccess(this, Strings.EqualsIgnoreCase(GetConnectionProperty("supportenhancedsql"), "false") ? DataAccessOptions.Default : DataAccessOptions.EnhancedQuery));
		}

		public override void Open()
		{
			GetNext();
			base.Open();
		}

		public new System.Data.CData.Facebook.StatementFactory GetStatementFactory()
		{
			return new System.Data.CData.Facebook.StatementFactory();
		}

		public void SetListener(SessionListener value)
		{
			listener = value;
		}

		public void SetSchemaSource(SchemaSource source)
		{
			schemaSource = source;
		}

		public SchemaSource GetSchemaSource()
		{
			return schemaSource;
		}

		public void SetIsolationLevel(int level)
		{
			isolationLevel = level;
			GetNext().SetIsolationLevel(level);
		}

		public void StartTransaction()
		{
			GetNext().BeginTransaction();
		}

		public string GetConnectionProperty(string name)
		{
			string value;
			return name != null && properties.TryGetValue(Strings.NormalizeName(name), out value) ? value : null;
		}

		public void SetConnectionProperty(string name, string value)
		{
			properties[Strings.NormalizeName(name)] = value;
		}

		public ODataProvider.ValueList<string> ListConnectionPropertyNames()
		{
			ODataProvider.ValueList<string> names = new ODataProvider.ValueList<string>();
			foreach (string name in properties.Keys)
			{
				names.Add(name);
			}
			return names;
		}

		/// <summary>An integer setting, or the default when it is unset or not a number.</summary>
		public int GetIntProperty(string name, int defaultValue)
		{
			int value;
			return int.TryParse(GetConnectionProperty(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : defaultValue;
		}

		/// <summary>An integer setting (S) or its default.</summary>
		public int S(string name, int defaultValue)
		{
			return GetIntProperty(name, defaultValue);
		}

		/// <summary>The folder of the table definitions (Location), by default the Schema folder beside the assembly.</summary>
		public string aM()
		{
			string location = GetConnectionProperty("location");
			if (!Strings.IsNullOrEmpty(location))
			{
				return Environment.ExpandEnvironmentVariables(location);
			}
			return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(ConnectionSession).Assembly.Location), "Schema");
		}

		/// <summary>Sets a setting (E).</summary>
		public void E(string name, string value)
		{
			SetConnectionProperty(name, value);
		}

		/// <summary>Writes a line to the log (tY).</summary>
		public void tY(string message, int level)
		{
			LogMessage(message, level);
		}

		/// <summary>Whether the provider has a feature (se): one of ProviderSettings.GetFeatures.</summary>
		public bool se(string feature)
		{
			return Array.IndexOf(ProviderSettings.GetFeatures().Split(','), feature) >= 0;
		}

		/// <summary>A boolean engine option (sl).</summary>
		public bool sl(DbOptions option)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(option, false);
		}

		/// <summary>An engine option (sC).</summary>
		public object sC(DbOptions option)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsObject(option);
		}

		/// <summary>An engine option or its default (d).</summary>
		public object d(DbOptions option, object defaultValue)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsObject(option, defaultValue);
		}

		/// <summary>An integer engine option or its default (x).</summary>
		public int x(DbOptions option, int defaultValue)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsInteger(option, defaultValue);
		}

		/// <summary>The columns of a table (x).</summary>
		public ColumnMetadata x(string catalog, string schema, string table)
		{
			return new ColumnMetadata(GetColumns(catalog, schema, table));
		}

		/// <summary>The engine options of the provider (XJ).</summary>
		public DbOption XJ()
		{
			return ConnectorConfiguration.optionBuilder.Build();
		}

		/// <summary>Whether identifiers are reported in upper case (aY).</summary>
		public bool aY()
		{
			return tp("uppercaseidentifiers", false);
		}

		/// <summary>The timeout in seconds (ah).</summary>
		public int ah()
		{
			return GetConnectionTimeout();
		}

		/// <summary>A boolean setting (tp) or its default.</summary>
		public bool tp(string name, bool defaultValue)
		{
			return Strings.xj(GetConnectionProperty(name), defaultValue);
		}

		/// <summary>A boolean engine option of the provider (tc).</summary>
		public bool tc(DbOptions option, bool defaultValue)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(option, defaultValue);
		}

		/// <summary>The batch manager of a statement (sN): the data access chain's, when it keeps one.</summary>
		public IBatchOperationMgr sN(SqlStatement statement)
		{
			IDataAccess next = GetNext();
			return next as IBatchOperationMgr;
		}

		public int GetConnectionTimeout()
		{
			return GetIntProperty("timeout", 60);
		}

		public string GetCatalogName()
		{
			return "CData";
		}

		public string GetSchemaName()
		{
			return "Facebook";
		}

		public TableInfo[] GetTables(string catalog, string schema, string table) { return GetNext().GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return GetNext().GetViews(catalog, schema, view); }
		public global::EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) { return GetNext().GetColumns(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return GetNext().GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return GetNext().GetProcedureParameters(catalog, schema, procedure); }

		public object GetDbOption(DbOptions option)
		{
			return ConnectorConfiguration.optionBuilder.GetConfigAsObject(option);
		}

		public void RegisterFunction(IFunction function)
		{
			FunctionRegistry.Register(function);
		}

		public IFunctionResolver GetFunctionResolver(SqlStatement statement)
		{
			return FunctionRegistry.Resolver;
		}

		public ILogger GetLogger()
		{
			return new SessionLogger(this);
		}

		/// <summary>Writes a line to the log listener and the log file when the verbosity allows it.</summary>
		public void LogMessage(string message, int level)
		{
			int verbosity = GetIntProperty("verbosity", 1);
			if (level > verbosity)
			{
				return;
			}
			SessionListener h = listener;
			if (h != null)
			{
				h(level, message);
			}
			string logfile = GetConnectionProperty("logfile");
			if (!string.IsNullOrEmpty(logfile))
			{
				try
				{
					System.IO.File.AppendAllText(logfile, DateTime.Now.ToString("s", CultureInfo.InvariantCulture) + "\t" + level + "\t" + message + Environment.NewLine);
				}
				catch (Exception)
				{
				}
			}
		}

		private sealed class SessionLogger : ILogger
		{
			private readonly ConnectionSession session;

			public SessionLogger(ConnectionSession session)
			{
				this.session = session;
			}

			public void Log(int logLevel, string code, string message) { session.LogMessage(message, logLevel); }
			public void Log(int logLevel, string code, byte[] message) { Log(logLevel, code, message, 0, message.Length); }
			public void Log(int logLevel, string code, byte[] message, int offset, int length) { Log(logLevel, code, Encoding.UTF8.GetString(message, offset, length)); }
			public void Log(int logLevel, string code, string format, string[] args) { Log(logLevel, code, string.Format(format, (object[])args)); }
			public void LogException(int verbosity, string code, Exception ex) { Log(verbosity, code, ex.Message); }
		}
	}

	/// <summary>
	/// The head of a session's chain: a SELECT on a sys_ table, and its columns, go to the metadata
	/// tables (FacebookMetadataAccess), which need no request; everything else goes down the chain.
	/// </summary>
	internal sealed class MetadataTablesAccess : ProxyIDataAccess
	{
		public MetadataTablesAccess(IDataConnection connection, IDataAccess next) : base(connection, next)
		{
		}

		private static bool IsMetadataTable(string table)
		{
			return table != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase);
		}

		public override global::EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			return IsMetadataTable(table) ? new FacebookMetadataAccess(connection).GetColumns(catalog, schema, table) : base.GetColumns(catalog, schema, table);
		}

		public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
		{
			SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
			return select != null && IsMetadataTable(select.GetTableName()) ? new FacebookMetadataAccess(connection).ExecuteQuery(sqlQuery, parameters, behavior) : base.ExecuteQuery(sqlQuery, parameters, behavior);
		}
	}

	/// <summary>How the session treats values: UseLocalTime sends dates as UTC.</summary>
	internal sealed class SessionSettings
	{
		public bool UseLocalTime;
	}

	/// <summary>The session a connection makes (FacebookConnection.Initialize) and the one commands use before theirs is open.</summary>
	internal class DefaultProviderConnection : ConnectionSession
	{
		public DefaultProviderConnection(string frameworkName) : base(frameworkName)
		{
		}
	}

	/// <summary>
	/// The statement a command runs: the engine statement under the names the command uses, with
	/// the session that owns it.
	/// </summary>
	internal class AdoStatement : Statement
	{
		private IResultSet lastResult;

		public AdoStatement(ConnectionSession connection, int commandType, SqlParser query) : base(connection, commandType, query)
		{
		}

		public ConnectionSession GetOwnerConnection()
		{
			return (ConnectionSession)GetConnection();
		}

		public void SetOwnerConnection(ConnectionSession connection)
		{
			SetConnection(connection);
		}

		/// <summary>What the command must do before running: 2 open the connection, 4 check the licence.</summary>
		public int GetRequestFlags()
		{
			return GetConnectionBehavior() | 4;
		}

		public void ResetParameters()
		{
			lastResult = null;
		}

		public SqlTable GetTableReference()
		{
			return GetCursor();
		}

		public IResultSet GetResultSet(QueryParameterCollection parameters)
		{
			lastResult = ExecuteResultSet(parameters);
			return lastResult;
		}

		/// <summary>The result a reader still reads from, or null.</summary>
		public IResultSet GetResultSet()
		{
			return DataRetrievalObject() as IResultSet;
		}
	}

	/// <summary>A connection pool's entry: the settings builder of a connection string.</summary>
	internal sealed class ConnectionInfo
	{
		public DbConnectionStringBuilder Settings;
	}

	/// <summary>
	/// The connection pools by raw connection string. Connections are not pooled here, so no string
	/// has an entry and clearing has nothing to drop.
	/// </summary>
	internal sealed class ConnectionPools
	{
		private static readonly ConnectionPools instance = new ConnectionPools();
		private readonly Dictionary<string, ConnectionInfo> pools = new Dictionary<string, ConnectionInfo>();

		public static ConnectionPools GetInstance()
		{
			return instance;
		}

		public ConnectionInfo Find(string connectionString)
		{
			ConnectionInfo info;
			lock (pools) return connectionString != null && pools.TryGetValue(connectionString, out info) ? info : null;
		}

		public void ClearPool(string connectionString)
		{
			lock (pools) if (connectionString != null) pools.Remove(connectionString);
		}

		public void ClearAll()
		{
			lock (pools) pools.Clear();
		}
	}

	/// <summary>One name=value pair of a connection string.</summary>
	internal sealed class ConnectionStringPair
	{
		public readonly string Key;
		public readonly string Value;

		public ConnectionStringPair(string key, string value)
		{
			Key = key;
			Value = value;
		}

		public string Name { get { return Key; } }
	}

	/// <summary>
	/// Reads a connection string pair by pair: name=value separated by ';', values may be quoted with
	/// ' or " (a doubled quote inside stands for one).
	/// </summary>
	internal sealed class ConnectionStringParser
	{
		private readonly string text;
		private int pos;

		public ConnectionStringParser(string text)
		{
			this.text = text ?? "";
		}

		public ConnectionStringPair Next()
		{
			while (pos < text.Length && (text[pos] == ';' || char.IsWhiteSpace(text[pos])))
			{
				pos++;
			}
			if (pos >= text.Length)
			{
				return null;
			}
			int eq = text.IndexOf('=', pos);
			int semi = text.IndexOf(';', pos);
			if (eq < 0 || (semi >= 0 && semi < eq))
			{
				string bare = (semi < 0 ? text.Substring(pos) : text.Substring(pos, semi - pos)).Trim();
				pos = semi < 0 ? text.Length : semi + 1;
				return new ConnectionStringPair(bare, "");
			}
			string key = text.Substring(pos, eq - pos).Trim();
			pos = eq + 1;
			while (pos < text.Length && text[pos] == ' ')
			{
				pos++;
			}
			StringBuilder value = new StringBuilder();
			if (pos < text.Length && (text[pos] == '"' || text[pos] == '\''))
			{
				char quote = text[pos++];
				while (pos < text.Length)
				{
					if (text[pos] == quote)
					{
						if (pos + 1 < text.Length && text[pos + 1] == quote)
						{
							value.Append(quote);
							pos += 2;
							continue;
						}
						pos++;
						break;
					}
					value.Append(text[pos++]);
				}
				while (pos < text.Length && text[pos] != ';')
				{
					pos++;
				}
			}
			else
			{
				int end = text.IndexOf(';', pos);
				if (end < 0)
				{
					end = text.Length;
				}
				value.Append(text.Substring(pos, end - pos).Trim());
				pos = end;
			}
			return new ConnectionStringPair(key, value.ToString());
		}
	}

	/// <summary>Writes name=value pairs into a connection string, quoting values that need it.</summary>
	internal sealed class ConnectionStringComposer
	{
		private readonly StringBuilder text = new StringBuilder();

		public void Append(string key, string value)
		{
			if (text.Length > 0)
			{
				text.Append(';');
			}
			text.Append(key).Append('=');
			if (value == null)
			{
				return;
			}
			if (value.IndexOfAny(new char[] { ';', '"', '\'' }) >= 0 || value.Trim() != value)
			{
				text.Append('"').Append(value.Replace("\"", "\"\"")).Append('"');
			}
			else
			{
				text.Append(value);
			}
		}

		public string Build()
		{
			return text.ToString();
		}
	}

	/// <summary>The name=value pairs of a configuration text (FacebookConnection.Config).</summary>
	internal sealed class ConfigReader
	{
		public readonly List<ConnectionStringPair> Pairs = new List<ConnectionStringPair>();

		public ConfigReader(string config)
		{
			ConnectionStringParser parser = new ConnectionStringParser(config);
			for (ConnectionStringPair pair = parser.Next(); pair != null; pair = parser.Next())
			{
				Pairs.Add(pair);
			}
		}
	}
}

namespace System.Data.CData.Facebook
{
	using FacebookConnector;

	/// <summary>Makes the statement a command runs, on the session given.</summary>
	internal sealed class StatementFactory
	{
		/// <summary>commandType 4 (stored procedure) takes the text as the procedure's name.</summary>
		public AdoStatement CreateStatement(ConnectionSession connection, int commandType, string commandText)
		{
			string text = commandText ?? "";
			if (commandType == (int)CommandType.StoredProcedure && !text.TrimStart().StartsWith("EXEC", StringComparison.OrdinalIgnoreCase))
			{
				SqlParser parsed = SqlParser.Parse("EXEC " + text);
				return new AdoStatement(connection, commandType, new SqlParser(commandText, parsed.GetStatement(), parsed.GetStatementType()));
			}
			return new AdoStatement(connection, commandType, SqlParser.Parse(text));
		}
	}
}

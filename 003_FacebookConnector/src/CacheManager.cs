/*
 * Manages a cache database for the connector. It checks the driver and connection settings,
 * creates or reconciles cache tables against a TableSchema, and writes rows through a
 * CommandBuilder during a caching session. A session starts with StartCaching or BeginCaching,
 * which take a counted connection reference and create the target table, plus a "_TEMP" twin in
 * change-set mode. It ends with EndCaching, which finishes the change set or calls the wrapper's C
 * or A and then releases that reference. Every statement passes through a few Execute helpers that
 * log the SQL and its arguments and bind CacheParameters onto the shared ConnectionWrapper; the
 * class also builds and fills a set of asys_ catalog tables.
 */
using System;
using System.Data;
using System.Data.Common;

namespace FacebookConnector {

/// <summary>
/// A class that acts as a cache.
/// </summary>
internal class CacheManager
{
	#region Members

	private const int RETRY_INTERVAL = 5000;

	/// <summary>
	/// Optional sink for WriteLog; when null, every WriteLog call does nothing.
	/// </summary>
	public IMessageLogger				Log;
	public ColumnList<string>			PendingTables;
	/// <summary>
	/// Set at the end of a successful BeginCaching and cleared in EndCaching's finally block; while
	/// it is true, a second BeginCaching throws.
	/// </summary>
	private bool						m_transaction			= false;
	private string						m_cacheConnectionKey	= null;
	private ConnectionWrapper			m_connectionProps		= null;
	private bool						m_isForSchemaOnly		= false;
	public bool							UseTempTable			= false;
	/// <summary>
	/// Listener supplied per session by BeginCaching and cleared by EndCaching, so trace events and
	/// row notifications only reach it during a session.
	/// </summary>
	private ChangeListener				m_logWriter				= null;
	/// <summary>
	/// Replaced with a fresh CommandBuilder on every BeginCaching; Insert, Update and the row
	/// lookup take their prepared DbCommand and parameter order from it.
	/// </summary>
	private CommandBuilder				m_commandProcessor		= null;
	internal TableSchema				Table;
	public TableSync					ChangeSet;
	private string						m_cacheName				= null;
	private string						m_tempName				= null;
	/// <summary>
	/// Counts the nested OpenConnection calls that have not yet been released; ReleaseConnection
	/// calls the wrapper's N only when this drops to zero or below.
	/// </summary>
	private int							m_connectionReferences  = 0;
	/// <summary>
	/// When true, ReleaseConnection returns at once without decrementing the reference count.
	/// </summary>
	private bool						m_closeConnectionOnRemove = false;
	private int							m_retryFrequency		= RETRY_INTERVAL;
	public bool							AutoClose				= true;
	private ConnectionDictionary<string, ColumnList<string>> m_cachedQueries
		= new ConnectionDictionary<string, ColumnList<string>>();
	private SyncOptions					m_config				= new SyncOptions();
	/// <summary>
	/// Rows stored since the last periodic commit in IncrementRowCountForCommit, compared against
	/// m_config.Timeout().
	/// </summary>
	private int							m_currentDelayedCommitRowCount = 0;
	/// <summary>
	/// When true, BeginCaching, EndCaching and IncrementRowCountForCommit all skip their calls to
	/// the wrapper's S, C and A.
	/// </summary>
	internal bool						InTransaction			= false;
	/// <summary>
	/// Static, so AddCacheColumn and DropTable serialize across every CacheManager instance, not
	/// just within one.
	/// </summary>
	private static object				m_lock					= new object();

	#endregion
	#region Constructors

	/// <summary>
	/// Convenience overload that uses CacheMode.Default and a new SyncOptions.
	/// </summary>
	public CacheManager(string cacheDriver, string cacheConnection) : this(cacheDriver, cacheConnection, CacheMode.Default, new SyncOptions())
	{
	}

	public CacheManager(string cacheDriver, string cacheConnection, CacheMode cacheType,
		SyncOptions config)
	{
		// A null or zero-length driver or connection string is rejected before any wrapper is
		// built.
		if (cacheDriver == null || cacheDriver.Length <= 0) {
			throw ErrorFactory.s("CacheException", 
				"No driver for the cache database was configured. Set this with the CacheDriver property.", new object[0]);
		}
		if (cacheConnection == null || cacheConnection.Length <= 0) {
			throw ErrorFactory.s("CacheException", 
				"The connection string to the cache was not configured. Set this with the CacheConnection property.", new object[0]);
		}
		
		m_connectionProps = new ConnectionWrapper(cacheDriver,
			cacheConnection, cacheType, config);
		// Must run after the wrapper is assigned, because ApplyOptions dereferences
		// m_connectionProps.
		ApplyOptions(config);
		m_commandProcessor = new CommandBuilder(this);
	}
	#endregion

	#region Kickoffs
	public void StartCaching(string tablename, TableSchema schemaDefinition, 
		bool dropIfSchemaModified, bool isForSchemaOnly, ChangeListener log, 
		bool isChangeSetCache, long cacheSetTime)
	{
		// UseTempTable must be set before BeginCaching, which reads it to decide whether to create
		// the "_TEMP" table and whether to call S(false).
		UseTempTable		= isChangeSetCache;
		BeginCaching(tablename, schemaDefinition, dropIfSchemaModified, isForSchemaOnly, log);
		// The change set is attached only after the tables exist; its rowLimit takes cacheSetTime
		// directly.
		if (isChangeSetCache) {
			ChangeSet					= new TableSync(this);
			ChangeSet.rowLimit			= cacheSetTime;
		}
	}
	public void BeginCaching(string tablename, TableSchema schemaDefinition, 
		bool dropIfSchemaModified, bool isForSchemaOnly, ChangeListener log)
	{
		// Prevents overlapping sessions on one instance; EndCaching must run before the next
		// BeginCaching.
		if (m_transaction) {
			throw ErrorFactory.s("CacheException", 
				"Cannot cache until the previous caching operation has completed.", new object[0]);
		}

		m_cacheName				= tablename;
		m_logWriter				= log;
		// This reference stays open for the whole session and is released by EndCaching's finally
		// block.
		OpenConnection();

		if (UseTempTable) {
			// For example, "Orders" gets a companion table "Orders_TEMP", which is created before
			// the main table.
			m_tempName = tablename + "_TEMP";
			CreateCacheTable(m_tempName, schemaDefinition, dropIfSchemaModified);
		}

		CreateCacheTable(tablename, schemaDefinition, dropIfSchemaModified);

		// S(false) is called only in direct mode outside an outer transaction, and EndCaching's
		// matching C or A uses the same guard.
		if (!UseTempTable && !InTransaction)
			m_connectionProps.S(false);

		// Set only after both tables were created, so a failure in CreateCacheTable leaves the
		// instance able to begin again.
		m_transaction = true;
		m_commandProcessor = new CommandBuilder(this);
		this.Table = schemaDefinition;
		m_isForSchemaOnly = isForSchemaOnly;
	}
	#endregion

	#region reconfiguration
	internal void ApplyOptions(SyncOptions newConfiguration)
	{
		m_config = newConfiguration;
		// Flag 1 pushes IsDirty() into the dialect's t and flag 2 pushes IsCommitted() into u;
		// SetDebug always receives IsLocked() whatever the flags.
		if (m_config.HasFlag(1)) {
			m_connectionProps.ky().GetSqlDialect().t(m_config.IsDirty());
		}
		if (m_config.HasFlag(2)) {
			m_connectionProps.ky().GetSqlDialect().u(m_config.IsCommitted());
		}
		m_connectionProps.ky().SetDebug(m_config.IsLocked());
	}

	internal SyncOptions GetOptions()
	{
		return m_config;
	}
	#endregion
	#region reinit
	public string GetActiveTableName()
	{
		// Yields the "_TEMP" name in change-set mode, so with "Orders" it returns "Orders_TEMP";
		// otherwise it returns the main cache name.
		return UseTempTable ? m_tempName : m_cacheName;
	}
	public void EndCaching(bool needCommit) {
		
		try {
			// In change-set mode only ChangeSet.Finish runs here, and m_cacheName keeps its value.
			if (UseTempTable) {
				ChangeSet.Finish();
			} 
			else {
				m_cacheName = null;
				// C is chosen when the caller asks for a commit or the session was schema-only;
				// otherwise A is called, and neither is called inside an outer transaction.
				if (m_transaction && !InTransaction) {
					if (needCommit || m_isForSchemaOnly) {
						m_connectionProps.C();
					} else {
						m_connectionProps.A();
					}
				}
			}
		} finally {
			// The finally block runs even when Finish, C or A throws, so the instance can always
			// start a new session; exceptions from the builder's G are discarded.
			if (m_commandProcessor != null)
				try { m_commandProcessor.G(); } catch {}
			m_transaction = false;
			this.Table = null;
			m_logWriter = null;
			ReleaseConnection();
		}
	}
	public virtual void OpenConnection() {
		// Whenever the wrapper's R() reports true, the wrapper's i is run, the log key is rebuilt
		// from the provider name, and the reference count restarts at zero before this call's
		// increment.
		if (m_connectionProps.R()) {
			m_connectionProps.i();
			m_cacheConnectionKey = m_connectionProps.ky().ResolveProviderName() + "[" + StringHelper.Tr(m_connectionProps.k()) + "]";
			WriteLog(StringHelper.Dr("Opening connection: {0}.", new string[] { m_cacheConnectionKey }), 4);
			m_connectionReferences = 0;
		}
		++m_connectionReferences;
	}
	public virtual void ReleaseConnection() {
		// ReleaseConnection does nothing while R() reports true, which is the same condition that
		// makes the Execute helpers throw "You must first connect."
		if (!m_connectionProps.R()) {
			if (m_closeConnectionOnRemove) {	
				return;
			}

			// decrement reference count
			if (--m_connectionReferences <= 0) {
				// Only the outermost release reaches zero. For example, RegisterTable opens to 1,
				// AddCatalogTable opens to 2 and releases to 1, and RegisterTable's own release
				// reaches 0 and calls N.
				m_connectionProps.N();
				WriteLog(StringHelper.Dr("Releasing connection: {0}.", new string[] { m_cacheConnectionKey }), 4);
			}
		}
	}

	public virtual void CloseConnection() {
		// already cleaned up?
		if (m_connectionProps == null || m_connectionProps.R()) {
			return;
		}
		// Unlike ReleaseConnection, this ignores outstanding references: it zeroes the count and
		// calls N immediately.
		WriteLog(MessageFormat.N("Closing connection: {0}.", new object[] { m_cacheConnectionKey }), 2);
		// reset reference count (since this is for real).
		m_connectionReferences = 0;
		m_connectionProps.N();
	}

	internal ConnectionWrapper GetConnection()
	{
		return m_connectionProps;
	}
	#endregion

	#region query
	public virtual IDataReader ExecuteReader(string fullQuery, CommandBehavior behavior, ColumnList<ParamSpec> strongParams) {
		// Logs at level 2; ExecuteReaderLogged lets internal callers such as TableExists and
		// CompareSchema log at level 4 instead.
		return ExecuteReaderLogged(fullQuery, behavior, strongParams, 2);
	}
	public virtual IDataReader ExecuteReaderLogged(string fullQuery, 
		CommandBehavior behavior, ColumnList<ParamSpec> strongParams, int loglevel) {
		return DBQueryReader(fullQuery, behavior, GenerateArgsForQuery(strongParams), loglevel);
	}

	// just does the work.
	private IDataReader DBQueryReader(string fullQuery, CommandBehavior behavior, ColumnList<CacheParameter> parameters, int loglevel) {       
		// The command is prepared and run by DBQueryWithCache, and the reader is then fetched from
		// the wrapper's q.
		DBQueryWithCache(fullQuery, behavior, parameters, loglevel);
		IDataReader reader = m_connectionProps.q();
		return reader;
	}

	public virtual IDataReader ExecuteReaderWithParams(string fullQuery,
		CommandBehavior behavior, ColumnList<ParamSpec> strongParams) {
		// Differs from DBQueryWithCache in loading the SQL through the wrapper's E instead of
		// I(fullQuery, false), and in logging before the connection check.
		ColumnList<CacheParameter> parameters = GenerateArgsForQuery(strongParams);
		WriteLog(BuildMonitorString(fullQuery, parameters), 2);
		if (m_connectionProps.R()) {
			throw new Exception("You must first connect.");
		}
		m_connectionProps.E(fullQuery);
		m_connectionProps.o(behavior);
		using (Cursor<CacheParameter> enumer = parameters.k()) {
			while (enumer.MoveNext()) {
				m_connectionProps.f(enumer.Current);
			}
		}
		m_connectionProps.V();
		return m_connectionProps.q();
	}
	public virtual int ExecuteNonQuery(string fullQuery, ColumnList<ParamSpec> strongParams) {
		// Logs at level 4 through the two-argument ExecuteUpdate overload.
		return ExecuteUpdate(fullQuery, GenerateArgsForQuery(strongParams));
	}

	// generates a set of cache parameters from the parameter specifications.
	private ColumnList<CacheParameter> GenerateArgsForQuery(ColumnList<ParamSpec> strongParams) {
		// A null spec list yields an empty list rather than null, which the helpers that enumerate
		// parameters without a null check depend on.
		ColumnList<CacheParameter> parameters = new ColumnList<CacheParameter>();
		if (strongParams != null) {
			using (Cursor<ParamSpec> enumer = strongParams.k()) {
				while (enumer.MoveNext()) {
					ParamSpec spec = enumer.Current;
					// Each spec's type string in l is turned into a DbType, g is passed as the
					// second constructor argument, and d is applied through o.
					CacheParameter param = new CacheParameter(MapDbType(spec.l), spec.g);
					param.o(spec.d);
					parameters.Add(param);
				}
			}
		}
		return parameters;
	}
	// Convert a string representation of a type assertion to a database type.
	protected internal DbType MapDbType(string typecode)
	{   
		// Two steps: TypeMapper.B maps the type code to a Type, then TypeMapper.S maps that Type
		// to a DbType.
		Type typeObject = TypeMapper.B(typecode);
		DbType dbtype = TypeMapper.S(typeObject);
		return dbtype;
	}

	// does the command dispatch
	private int ExecuteUpdate(string fullQuery, ColumnList<CacheParameter> parameters) {       
		return ExecuteUpdate(fullQuery, parameters, 4);
	}
	private int ExecuteUpdate(string fullQuery, ColumnList<CacheParameter> parameters, int loglevel) {    
		int affected;
		// The SQL is logged before the connection check, so a failing call still leaves a log
		// entry.
		WriteLog(BuildMonitorString(fullQuery, parameters), loglevel);
		if (m_connectionProps.R()) {
			throw ErrorFactory.s("ExecuteException", "You must first connect.", new object[0]);
		}
		// Each parameter is bound in list order, so positional placeholders must appear in the
		// same order the list was built.
		m_connectionProps.I(fullQuery, false);
		if (parameters != null)
		{
			using (Cursor<CacheParameter> enumer = parameters.k()) {
				while (enumer.MoveNext()) {
					m_connectionProps.f(enumer.Current);
				}
			}
		}

		m_connectionProps.D();
		// Returns the wrapper's kR() after D() runs; GetAffectedRows reads the same value later.
		affected = m_connectionProps.kR();
		return affected;
	}
	private int ExecuteUpdateWithCache(DbCommand command, string fullQuery, ColumnList<CacheParameter> parameters) {    
		int affected;
		// fullQuery is used only for the log line; the statement that runs is the prepared
		// DbCommand handed to the wrapper's C.
		WriteLog(BuildMonitorString(fullQuery, parameters), 4);
		if (m_connectionProps.R()) {
			throw ErrorFactory.s("ExecuteException", "You must first connect.", new object[0]);
		}
		m_connectionProps.C(command);
		if (parameters != null)
		{
			using (Cursor<CacheParameter> enumer = parameters.k()) {
				while (enumer.MoveNext()) {
					m_connectionProps.f(enumer.Current);
				}
			}
		}

		m_connectionProps.D();
		affected = m_connectionProps.kR();
		return affected;
	}
	private void ExecuteUpdateWithCache(DbCommand command, string fullQuery, 
		CommandBehavior behavior, ColumnList<CacheParameter> parameters, int loglevel) {
		// Reader-style counterpart: it sets the behavior, binds the parameters and runs V, but
		// returns nothing, so callers read the outcome with kk() and then call L().
		WriteLog(BuildMonitorString(fullQuery, parameters), loglevel);
		if (m_connectionProps.R()) {
			throw ErrorFactory.s("ExecuteException", "You must first connect.", new object[0]);
		}
		m_connectionProps.C(command);
		m_connectionProps.o(behavior);

		// No null check here; the callers pass the builder's L() list.
		using (Cursor<CacheParameter> enumer = parameters.k()) {
			while (enumer.MoveNext()) {
				m_connectionProps.f(enumer.Current);
			}
		}

		m_connectionProps.V();
	}
	private void ExecuteCacheQueryWithIndividualRecordedQueries(DbCommand command, string fullQuery, 
		CommandBehavior behavior, ColumnList<CacheParameter> parameters) {
		// Fixes the log level at 2 for UpdateCachedRow's reader path.
		ExecuteUpdateWithCache(command, fullQuery, behavior, parameters, 2);
	}

	public int GetAffectedRows() {
		return m_connectionProps.kR();
	}
	// does the work.
	private void DBQueryWithCache(string fullQuery, CommandBehavior behavior, ColumnList<CacheParameter> parameters, int loglevel)
	{
		// The shared path for ExecuteReader and friends: log, check the connection, load the SQL
		// with I(fullQuery, false), set the behavior, bind, then V; the reader is fetched
		// separately by the caller.
		WriteLog(BuildMonitorString(fullQuery, parameters), loglevel);
		if (m_connectionProps.R()) {
			throw ErrorFactory.s("ExecuteException", "You must first connect.", new object[0]);
		}
		m_connectionProps.I(fullQuery, false);
		m_connectionProps.o(behavior);
		using (Cursor<CacheParameter> enumer = parameters.k()) {
			while (enumer.MoveNext()) {
				m_connectionProps.f(enumer.Current);
			}
		}

		m_connectionProps.V();
	}

	private string BuildMonitorString(string fullQuery, ColumnList<CacheParameter> parameters) {
		StringAppender	builder			= new StringAppender();
		// Builds text such as "Executing cache query: [SELECT ...] Args: [p1='5',p2='NULL']", with
		// the Args part left out when the list is null or empty.
		builder.Fg(MessageFormat.N("Executing cache query: [{0}] ", new object[] { fullQuery }));
		if ((parameters != null) && (parameters.i() > 0)) {
			StringAppender arguments	= new StringAppender();
			bool first				= true;

			for (int i = 1; i <= parameters.i(); i++)
			{
				if (!first) {
					arguments.Fg(",");
				}
				CacheParameter param	= parameters.i(i - 1);
				// A parameter whose R() is null is labeled "p" plus its 1-based position, so the
				// second entry becomes p2; a null k() prints as NULL inside the quotes.
				string paramname		= param.R() == null ? "p" + i : param.R();
				string paramvalue		= param.k() == null ? "NULL" : param.k().ToString();

				arguments.Fg(paramname).Fg("=").Fg("'").Fg(paramvalue).Fg("'");

				first					= false;
			}
			builder.Fg(MessageFormat.N("Args: [{0}]", new object[] { arguments.ToString() }));
		}
		string monitor			= builder.ToString();
		return monitor;
	}
	#endregion
	#region ddl file
	private void CreateCacheTable(string cachename, TableSchema schema, bool dropIfModified) {
		// Nothing is created or checked unless schema.j().mm() is null; otherwise the call has no
		// effect.
		if (schema.j().mm() == null) {
			if (!TableExists(cachename)) {
				CreateNewCacheTable(cachename, schema);
			} else {
				ModifyCacheTable(cachename, schema, dropIfModified);
			}
		}
	}

	public bool ShouldReplicateIndividually(string name) {
		bool flag		= false;
		// The setting is split on commas and each entry is compared with name through
		// StringHelper.Dj; the loop keeps going after a match, which does not change the result.
		string[] array	= StringHelper.DO(OperationRegistry.DefaultConnection.a("replicatequeryindividualrecords"), ",");

		foreach (string query in array) {
			if (StringHelper.Dj(query, name)) {
				flag	= true;
			}
		}
		return flag;
	}
	public bool TableExists(string cachename)
	{
		IDataReader reader  = null;
		bool exists = false;
		try
		{
			// Opening here nests inside any reference the caller already holds; the finally block
			// releases only this one.
			OpenConnection();
			DatabaseProvider provider = GetConnection().ky();
			// WHERE 0=1 returns no rows, so the query only tests whether the table name resolves.
			string query = provider.BuildQuery(CacheQuery.k("SELECT * FROM [" + 
				cachename + "] WHERE 0=1", true));
			reader = ExecuteReaderLogged(query, CommandBehavior.Default, null, 4);
			exists = true; // Successfully completed query without exception 
		}
		catch
		{
			// Every exception means "not present", including failures unrelated to the table
			// itself.
			exists = false;
		}
		finally
		{
			try
			{
				ReleaseConnection();
			}
			catch{}
			// The reader is closed after the release, and errors from either step are discarded so
			// they cannot replace the return value.
			if (reader != null)
			{
				try
				{
					reader.Close();
				}catch{}
			}
		}
		return exists;
	}

	private void CreateNewCacheTable(string cachename, TableSchema schema)
	{
		OpenConnection();
		StringAppender commandBuilder	= new StringAppender();
		StringAppender colBuilder		= new StringAppender();
		// The table name and each column name go through the wrapper's L, and each column type
		// comes from the wrapper's k(kolon).
		commandBuilder.Fg("CREATE TABLE ").Fg(m_connectionProps.L(cachename)).Fg(" (");
		bool first					= true;
		try
		{
			using (Cursor<ColumnDefinition> columns = schema.aem.k()) {
				while (columns.MoveNext()) {
					ColumnDefinition kolon = columns.Current;
					if (!first)
					{
						commandBuilder.Fg(", ");
					}
					string kolonname    = kolon.y();
					string kolontipspec = m_connectionProps.k(kolon);

					commandBuilder.Fg(m_connectionProps.L(kolonname)).Fg(" ").Fg(kolontipspec);
					// Columns whose o() is true are collected for the key clause, comma-separated
					// in schema order.
					if (kolon.o()) {
						if (colBuilder.D() > 0) {
							colBuilder.Fg(", ");
						}
						colBuilder.Fg(m_connectionProps.L(kolonname));
					}
					first				= false;
				}
			}
			// The PRIMARY KEY clause is added only when key columns exist and IsAutoCommit() is
			// true. With key column Id and a second column Name, the statement becomes CREATE
			// TABLE t (Id type, Name type, PRIMARY KEY (Id)).
			if ((colBuilder.D() > 0) && m_config.IsAutoCommit()) {
				commandBuilder.Fg(", PRIMARY KEY (").Fg(colBuilder).Fg("))");
			} else
				commandBuilder.Fg(")");
			DispatchTraceEvent(3, commandBuilder.ToString());
			// The trace event is sent before execution, so the listener sees the DDL even when the
			// statement fails.
			ExecuteUpdate(commandBuilder.ToString(), new ColumnList<CacheParameter>(), 2);
		}
		finally {
			ReleaseConnection();
		}
	}

	private void ModifyCacheTable(string cachename, TableSchema schema, bool dropIfModified) {
		ColumnList<ColumnDefinition> modified	= new ColumnList<ColumnDefinition>();
		ColumnList<string> needsDropped			= new ColumnList<string>();

		// Fills modified with schema columns missing from the table and needsDropped with table
		// columns missing from the schema.
		CompareSchema(cachename, schema, modified, needsDropped);
		using (Cursor<ColumnDefinition> added = modified.k()) {
			while (added.MoveNext()) {
				ColumnDefinition kolon = added.Current;
				using (Cursor<string> removed = needsDropped.k()) {
					while (removed.MoveNext()) {
						// A new column whose v() equals a dropped name, ignoring case, is reported
						// only as a possible rename; no column is renamed.
						if (kolon.v().ToLower().Equals(removed.Current.ToLower())) {
							DispatchTraceEvent(4, string.Concat("Possible renaming of columns was detected. Columns have been added and removed from the table. Column: [", kolon.v(), "]."));
							break;
						}
					}
				}
			}
		}
		try
		{
			if (modified.i() > 0) {
				// New columns are added only when the caller allows changes and the wrapper's kT()
				// agrees; otherwise the schema exception is thrown.
				if (!dropIfModified || !m_connectionProps.kT()) {
					throw ErrorFactory.s("EnsureSchemaException", "Unable to cache data. The table schema has been modified.", new object[0]);
				}
				using (Cursor<ColumnDefinition> added = modified.k()) {
					while (added.MoveNext()) {
						ColumnDefinition kolon	= added.Current;
						string datatype			= m_connectionProps.k(kolon); 
						// One ALTER TABLE ... ADD is issued per missing column.
						UpdateCacheTable(cachename, kolon.y(), datatype);
					}
				}
			} 
			// Extra table columns are handled only when kS() agrees, and DropColumn then only
			// emits a trace event.
			if (needsDropped.i() > 0 && m_connectionProps.kS()) {
				using (Cursor<string> removed = needsDropped.k()) {
					while (removed.MoveNext()) {
						DropColumn(cachename, removed.Current);
					}
				}
			}
		}
		catch (Exception ex)
		{
			// Every failure in the try block is rethrown under the "Unable to alter the table
			// schema" message, including the schema-modified exception raised above.
			throw ErrorFactory.s("EnsureSchemaException", "Unable to alter the table schema. Error: {0}", new object[] { StringHelper.Tm(ex) });
		}
	}

	internal int CompareSchema(string cachename, TableSchema schema, 
		ColumnList<ColumnDefinition> modified, ColumnList<string> needsDropped) {
		OpenConnection();
		try {
			string query					= string.Concat("SELECT * FROM ",
				m_connectionProps.L(cachename),
				" WHERE 0=1");
			// Opens a schema-only reader so that both column names and GetSchemaTable metadata are
			// available without reading rows.
			IDataReader reader				= ExecuteReaderLogged(query, CommandBehavior.SchemaOnly, null, 4);
			ColumnList<string> cacheVarNames	= new ColumnList<string>();

			int colCount					= reader.FieldCount;
			for (int i = 0; i < colCount; i++)
			{
				cacheVarNames.Add(reader.GetName(i));
			}
			DataTable data                  = reader.GetSchemaTable();
			for (int i = 0; i < colCount; i++)
			{
				Type type               = (Type)data.Rows[i]["DataType"];
				int cacheType;
				try
				{
					// A type that TypeMapper.S cannot map is compared as DbType.Object.
					cacheType			= (int)TypeMapper.S(type);
				}
				catch
				{
					cacheType			= (int)DbType.Object;
				}
				string name				= data.Rows[i]["ColumnName"] as string;
				int cacheSize			= (int)data.Rows[i]["ColumnSize"];
				using (Cursor<ColumnDefinition> columns = schema.aem.k()) {
					while (columns.MoveNext()) {
						ColumnDefinition kolon = columns.Current;
						// Schema columns are matched to cache columns by y() through
						// StringHelper.Dj.
						if (!StringHelper.Dj(name, kolon.y()))
							continue;
						string kolontipspec = kolon.S();
						int kolonType		= kolon.A();
						// Type and size mismatches are only logged at level 1; they never add
						// entries to modified or needsDropped.
						if (kolonType != cacheType) {
							WriteLog(MessageFormat.N("Column {0} datatype '{1}' does not match the datatype found in the cache.", 
								new object[] { kolon.v(), kolontipspec }), 1);
						} else if (kolonType == (int)DbType.String && cacheSize != StringHelper.i(kolon.k(), -1)) {
							WriteLog(MessageFormat.N("Column {0} size ({1}) does not match the column size found in the cache ({2}).", 
								new object[] { kolon.v(), kolon.k(), cacheSize }), 1);
						}
					}
				}
			}
			// The reader must be closed before the release in the finally block; the rest of the
			// method uses only cacheVarNames.
			reader.Close();
			// columns of the schema that the cache does not have
			using (Cursor<ColumnDefinition> columns = schema.aem.k()) {
				while (columns.MoveNext()) {
					ColumnDefinition kolon	= columns.Current;
					string matchname		= kolon.y();
					bool found				= false;
					for (int i = 0; i < cacheVarNames.i(); i++) {
						if (StringHelper.Dj(cacheVarNames.i(i), matchname)) {
							found	= true;
							break;
						}
					}
					if (!found)
					{
						modified.Add(kolon);
					}
				}
			}
			// columns of the cache that the schema does not have
			using (Cursor<string> cacheNames = cacheVarNames.k()) {
				while (cacheNames.MoveNext()) {
					string kvmkol	= cacheNames.Current;
					bool found		= false;
					using (Cursor<ColumnDefinition> columns = schema.aem.k()) {
						while (columns.MoveNext()) {
							if (StringHelper.Dj(kvmkol, columns.Current.y())) {
								found	= true;
								break;
							}
						}
					}
					if (!found)
					{
						needsDropped.Add(kvmkol);
					}
				}
			}
		} finally {
			ReleaseConnection();
		}
		// Result code: 1 if any schema column is missing from the cache, else -1 if the cache only
		// has extra columns, else 0. Missing columns take precedence when both occur.
		if (modified.i() > 0) {
			return 1;
		} else if (needsDropped.i() > 0) {
			return -1;
		} else {
			return 0;
		}
	}

	// column missing from cache db
	private void DropColumn(string cachename, string columnname) {
		// Routes through AddCacheColumn with needsDrop set, which sends a trace event and issues
		// no SQL.
		AddCacheColumn(cachename, columnname, null, true);
	}
	private void UpdateCacheTable(string cachename, string colID, string dataType) {
		AddCacheColumn(cachename, colID, dataType, false);
	}
	// serves both mods and drops
	private void AddCacheColumn(string cachename, string colID, string dataType, bool needsDrop)
	{
		// The drop branch leaves the database unchanged; only the add branch builds and runs ALTER
		// TABLE.
		if (needsDrop) {
			DispatchTraceEvent(4, "Column '" + colID + "' is missing. This column will not be dropped from the database.");
		} else {
			string query					= string.Concat(new string[] { "ALTER TABLE ", 
			m_connectionProps.L(cachename), " ADD ",  
			m_connectionProps.L(colID), " ", dataType });
			DispatchTraceEvent(3, query);

			// The ALTER runs under the static lock with its own connection reference, released
			// even when the statement fails.
			lock (m_lock) {
				OpenConnection();
				try {
					ExecuteUpdate(query, null, 2);
				} finally {
					ReleaseConnection();
				}
			}
		}
	}
	// for trace events
	private void DispatchTraceEvent(int loglevel, string logevent)
	{				
		// Calls made outside a session have no listener, because BeginCaching sets it and
		// EndCaching clears it, so their events are dropped.
		if (m_logWriter != null) {
			m_logWriter.H(loglevel, logevent);
		}
	}

	#endregion
	#region data

	public void ClearTable()	{
		// Deletes from m_cacheName, not from the "_TEMP" table, even in change-set mode.
		StopEarlyIfNotCaching();
		string command				= StringHelper.Dr("DELETE FROM {0}", 
			new string[] { m_connectionProps.L(m_cacheName) });
		ExecuteUpdate(command, new ColumnList<CacheParameter>());
	}

	public void DropTable(string tablename)
	{
		// The existence check opens and releases its own nested reference inside the one taken
		// here.
		lock (m_lock) {
			OpenConnection();
			try {
				if (TableExists(tablename)) {
					ExecuteUpdate("DROP TABLE " + m_connectionProps.L(tablename), null);
				}
			}
			finally {
				ReleaseConnection();
			}
		}
	}

	private void StopEarlyIfNotCaching() {
		// Guards every row operation on m_cacheName, which BeginCaching sets and the direct-mode
		// path of EndCaching sets back to null.
		if (StringHelper.Df(m_cacheName)) {
			throw ErrorFactory.s("EnsureChangeSetException", "Can only modify cache while in a change set that is active", new object[0]);
		}
	}
	
	private void IncrementRowCountForCommit() {
		// With Timeout() at 3, calls 1 to 3 raise the count to 3; call 4 finds 3 >= 3, runs C and
		// S(false), resets to 0 and counts itself as 1; the next flush comes on call 7.
		if (!InTransaction && m_config.Timeout() > 0) {
			if (m_currentDelayedCommitRowCount >= m_config.Timeout()) {
				m_connectionProps.C();
				WriteLog(MessageFormat.N("Submitting Transaction: ", new object[0]), 2);
				m_connectionProps.S(false);
				m_currentDelayedCommitRowCount = 0;
			}
			m_currentDelayedCommitRowCount++;
		}
	}

	public void Insert(CacheCommand oInsert) {
		// The listener is notified before the guard, so it also hears about rows that the guard
		// then rejects.
		if (m_logWriter != null) {
			m_logWriter.P(m_cacheName, oInsert);
		}
		StopEarlyIfNotCaching();
		// The periodic commit runs before this row's command, so it covers only rows stored
		// earlier.
		IncrementRowCountForCommit();
		DbCommand command				= m_commandProcessor.f(oInsert);
		ColumnList<CacheParameter> parameterOrder	= m_commandProcessor.L();
		// The DbCommand, its SQL text and its parameter order all come from the builder, and L()
		// must be read right after f builds the command so they belong together.
		ExecuteUpdateWithCache(command, m_commandProcessor.q(), parameterOrder);
	}

	public void Update(CacheCommand oUpdate) {
		if (m_logWriter != null) {
			m_logWriter.Y(m_cacheName, oUpdate);
		}
		StopEarlyIfNotCaching();
		IncrementRowCountForCommit();
		DbCommand command				= m_commandProcessor.S(oUpdate);
		ColumnList<CacheParameter> parameterOrder	= m_commandProcessor.L();
		// Same pattern as Insert but uses the builder's S, and i for the logged SQL text.
		ExecuteUpdateWithCache(command, m_commandProcessor.i(), parameterOrder);
	}

	private bool IsRowCached(CacheCommand row) {
		DbCommand lookup				= m_commandProcessor.h(row);
		// When the builder returns no lookup command, the row counts as not cached, so Store falls
		// back to Insert.
		if (lookup == null) {
			return false;
		}
		ColumnList<CacheParameter> parameterOrder	= m_commandProcessor.L();

		ExecuteUpdateWithCache(
			lookup, 
			m_commandProcessor.k(), 
			CommandBehavior.Default,
			parameterOrder,
			5);

		// The answer is read through kk() before L() is called on the wrapper.
		bool cached						= m_connectionProps.kk();
		m_connectionProps.L();
		return cached;
	}

	private int UpdateCachedRow(CacheCommand oUpdate) {
		if (m_logWriter != null) {
			m_logWriter.F(m_cacheName, oUpdate);
		}
		StopEarlyIfNotCaching();
		IncrementRowCountForCommit();
		DbCommand command				= m_commandProcessor.M(oUpdate);
		ColumnList<CacheParameter> parameterOrder	= m_commandProcessor.L();

		int cachedRecordCount;
		// When the builder's C() is true, the update runs reader-style and the count becomes 1 or
		// 0 from kk(); otherwise it is the value returned from kR(). Store ignores this result.
		if (m_commandProcessor.C()) {
			ExecuteCacheQueryWithIndividualRecordedQueries(command, m_commandProcessor.W(), CommandBehavior.Default, parameterOrder);
			bool updated				= m_connectionProps.kk();
			m_connectionProps.L();
			cachedRecordCount			= updated ? 1 : 0;
		} else {
			cachedRecordCount			= ExecuteUpdateWithCache(command, m_commandProcessor.W(), parameterOrder);
		}

		return cachedRecordCount;
	}

	public virtual string ReadScalar(CacheQuery query) {
		return m_connectionProps.b(query);
	}

	public void ExecuteCustom(string cacheStatement, string repTable) {
		OpenConnection();
		try {
			// The wrapper's b turns the statement and replication table into the SQL that is
			// executed at log level 4.
			string command		= m_connectionProps.b(cacheStatement, repTable);
			ExecuteUpdate(command, null);
		} finally {
			ReleaseConnection();
		}
	}

	public void Store(CacheCommand row) {
		StopEarlyIfNotCaching();
		// In change-set mode with a ready adapter, rows go to the change set, keyed by the value
		// at ChangeSet.keyOrdinal, instead of being written directly.
		if (UseTempTable && ChangeSet.adapterReady) {
			int tableColumns			= this.Table.aem.i();
			object key					= row.K(ChangeSet.keyOrdinal);
			bool replication			= true;

			ChangeSet.AddRow(row, replication, tableColumns, key);
		} else {
			// Otherwise an update-or-insert: a lookup decides between UpdateCachedRow and Insert,
			// so the builder's lookup command must match its update command.
			if (IsRowCached(row)) {
				UpdateCachedRow(row);
			} else {
				Insert(row);
			}
		}
	}

	public bool HasLegacyTables() {
		string[] tableNames;
		try {
			OpenConnection();
			tableNames		= m_connectionProps.ki();
			int tableCount	= 0;

			for (int i = 0; i < tableNames.Length; i++) {
				// The match is case-insensitive and by prefix, so asys_tables and
				// asys_tablecolumns alone already meet the threshold of two.
				if (tableNames[i].ToLower().StartsWith("asys_table")) {
					tableCount++;
				}
			}
			if (tableCount >= 2)
				return true;
		} catch {
		} finally {
			ReleaseConnection();
		}

		return false;
	}

	public void EnsureSystemTables() {
		// Each catalog table is dropped and recreated, so calling this erases any rows registered
		// earlier.
		OpenConnection();
		try {
			CreateTablesTable();
			CreateColumnsTable();
			CreateProceduresTable();
			CreateParametersTable();
			CreateConstraintsTable();
			CreateConstraintColumnsTable();
		} finally {
			ReleaseConnection();
		}
	}


	private void RecreateTable(string tableName, string[] fieldNames, 
		string primaryKeyName) {
		OpenConnection();
		try {
			ColumnList<CacheParameter> parameters  = new ColumnList<CacheParameter>();

			// If the table found in the cache, drop before creating
			if (TableExists(tableName)) {
				// An existing table is dropped first, so the new definition always replaces the
				// old one.
				ExecuteUpdate("DROP TABLE " + m_connectionProps.L(tableName), parameters);
			}
			StringAppender queryBuilder         = new StringAppender(MessageFormat.N("CREATE TABLE ", new object[0]));
			queryBuilder.Fg(m_connectionProps.L(tableName)).Fg(" (");
			// fieldNames alternates name and type, so it must have an even length; each pair adds
			// one "name type" entry.
			for (int i = 0; i < fieldNames.Length; i += 2) {
				if (i > 0)   
				{
					queryBuilder.Fg(", ");
				}
				queryBuilder.Fg(m_connectionProps.L(fieldNames[i])).Fg(" ").Fg(fieldNames[i + 1]);
			}
			queryBuilder.Fg(MessageFormat.N(",", new object[0]));
			// Only a single key column is supported: primaryKeyName is wrapped by L and placed in
			// one PRIMARY KEY clause.
			queryBuilder.Fg(MessageFormat.N("PRIMARY KEY ({0}))", new object[] { m_connectionProps.L(primaryKeyName) }));
			WriteLog(MessageFormat.N("Running command: {0}", new object[] { queryBuilder.ToString() }), 2);
			ExecuteUpdate(queryBuilder.ToString(), parameters);
			WriteLog(MessageFormat.N("Command completed successfully: {0}", new object[] { queryBuilder.ToString() }), 2);
		} finally {
			ReleaseConnection();
		}
	}

	private void CreateConstraintColumnsTable() {
		// Every column here shares the type returned by the wrapper's V for ("string", 200).
		string dataType		= m_connectionProps.V("string", 200);
		string[] fieldNames		= 
			{
				"Id",											dataType,
				"ConstraintId"										,dataType,
				"ColumnId"											,dataType
			};

		RecreateTable("asys_constraintcolumns", fieldNames, "ConstraintId");
	}

	private void CreateConstraintsTable() {
		string dataType		= m_connectionProps.V("string", 200);
		// ConstraintType gets a shorter string type than the other columns.
		string typeDataType	= m_connectionProps.V("string", 40);
		string[] fieldNames		= 
			{
				"Id",											dataType,
				"TableName"											,dataType,
				"ConstraintName"									,dataType,
				"ConstraintType"									,typeDataType
			};

		RecreateTable("asys_constraints", fieldNames, "Id");
	}

	private void CreateParametersTable() {
		string dataType						= m_connectionProps.V("string", 200);
		string smallDataType				= m_connectionProps.V("string", 10);
		string intType						= m_connectionProps.V("int", 0);
		// The pair order fixes the column order that AddCatalogParameter's positional INSERT
		// relies on.
		string[] fieldNames = {
			"Id",													dataType,
			"ProcedureName"													,dataType,
			"ParameterName"													,dataType,
			"Ordinal"													,intType,
			"Direction"													,smallDataType,
			"DataType"													,dataType,
			"Scale"													,intType
		};

		RecreateTable("asys_procedureparameters", fieldNames, "Id");
	}

	private void CreateProceduresTable() {
		string dataType		= m_connectionProps.V("string", 200);
		string[] fieldNames		= 
			{
				"Id",											dataType,
				"ProcedureName"										,dataType,
				"ProcedureType"										,dataType
			};

		RecreateTable("asys_procedures", fieldNames, "Id");
	}

	private void CreateColumnsTable() {
		string dataType		= m_connectionProps.V("string", 200);
		string intType		= m_connectionProps.V("int", 0);
		// The pair order must match the nine values AddCatalogColumn binds positionally: Id,
		// TableName, ColumnName, Ordinal, IsNullable, DataType, IsDbGenerated, IsOwnedByDB, Scale.
		string[] fieldNames		= {
			"Id",										dataType,
			"TableName"										,dataType,
			"ColumnName"										,dataType,
			"Ordinal"											,intType,
			"IsNullable"										,intType,
			"DataType"										,dataType,
			"IsDbGenerated"									,intType,
			"IsOwnedByDB"										,intType,
			"Scale"											,intType
		};
		RecreateTable("asys_tablecolumns", fieldNames, "Id");	
	}

	private void CreateTablesTable() {
		string dataType		= m_connectionProps.V("string", 200);
		// Five columns, matching the five positional values that AddCatalogTable binds.
		string[] fieldNames		= {
			"Id",										dataType,
			"TableName"										,dataType,
			"TableType"										,dataType,
			"CatalogName"										,dataType,
			"SchemaName"										,dataType
		};

		RecreateTable("asys_tables", fieldNames, "Id");
	}

	public void RegisterTable(string tableName, bool isView, ColumnList<ColumnInfo> axis) {
		try {
			// The outer reference keeps the connection open across the nested opens and releases
			// of the three helper calls.
			OpenConnection();
			AddCatalogTable(tableName, isView ? "VIEW" : "TABLE");
			using (Cursor<ColumnInfo> columns = axis.k()) {
				while (columns.MoveNext()) {
					AddCatalogColumn(tableName, columns.Current);
				}
			}
			AddCatalogConstraints(tableName, axis);
		} finally {
			ReleaseConnection();
		}
	}

	private string AddingParameterString(string sz)	{
		// Combines the prefix from the wrapper's km() with a name such as p1 to form a
		// placeholder.
		string prefix		= m_connectionProps.km();
		string name			= prefix + sz;
		return name;
	}

	private void AddCatalogConstraints(string tableName, ColumnList<ColumnInfo> axis) {
		OpenConnection();
		try {
			ColumnList<ColumnInfo> pkAxis	= new ColumnList<ColumnInfo>();
			using (Cursor<ColumnInfo> columns = axis.k()) {
				while (columns.MoveNext()) {
					// Only columns for which ColumnMapper.T is true become key constraints. Each
					// one gets its own constraint, so a two-column key yields two rows.
					if (ColumnMapper.T(columns.Current)) {
						pkAxis.Add(columns.Current);
					}
				}
			}
			if (pkAxis.i() > 0) {
				using (Cursor<ColumnInfo> columns = pkAxis.k()) {
					while (columns.MoveNext()) {
						ColumnInfo colAxis		= columns.Current;
						string colName			= ColumnMapper.u(colAxis);
						string insertPKSQL	=		"INSERT INTO asys_constraints VALUES (" +
							AddingParameterString("p1") + "," +
							AddingParameterString("p2") + "," +
							AddingParameterString("p3") + ",'PRIMARY KEY')";
						ColumnList<CacheParameter> parameters = new ColumnList<CacheParameter>();
						// For table users and a ColumnMapper.u value of id, the id is pk_users_id;
						// it fills the Id and ConstraintName columns of asys_constraints.
						string constID			= string.Concat("pk_", tableName, "_", colName);
						parameters.Add(new CacheParameter(ConnectionWrapper.s, constID));
						parameters.Add(new CacheParameter(ConnectionWrapper.s, tableName));
						parameters.Add(new CacheParameter(ConnectionWrapper.s, constID));
						ExecuteUpdate(insertPKSQL, parameters);
						// The list is emptied and refilled so its three values bind to the
						// constraint-columns insert.
						parameters.Clear();
						string insertPKColSQL = "INSERT INTO asys_constraintcolumns VALUES (" +
							AddingParameterString("p1") + "," + 
							AddingParameterString("p2") + "," + 
							AddingParameterString("p3") + ")";
						parameters.Add(new CacheParameter(ConnectionWrapper.s, constID));
						parameters.Add(new CacheParameter(ConnectionWrapper.s, constID));
						parameters.Add(new CacheParameter(ConnectionWrapper.s, ColumnMapper.I(colAxis)));
						ExecuteUpdate(insertPKColSQL, parameters);
					}
				}
			}
		} finally {
			ReleaseConnection();
		}
	}

	private void AddCatalogColumn(string tableName, ColumnInfo colAxis) {
		OpenConnection();
		try {
			string colCatalogSQL			= "INSERT INTO asys_tablecolumns VALUES (" +
				AddingParameterString("p1") + "," +
				AddingParameterString("p2") + "," +
				AddingParameterString("p3") + "," +
				AddingParameterString("p4") + "," +
				AddingParameterString("p5") + "," +
				AddingParameterString("p6") + "," +
				AddingParameterString("p7") + "," +
				AddingParameterString("p8") + "," +
				AddingParameterString("p9") + ")";
			// Only "bool" and "decimal" (compared in lower case) are rewritten; any other type
			// string is stored with its original case.
			string typeStr				= ColumnMapper.C(colAxis);
			string comp					= typeStr.ToLower();
			if (comp.Equals("bool")) {
				typeStr					= "boolean";
			}
			if (comp.Equals("decimal")) {
				typeStr					= "double";
			}

			ColumnList<CacheParameter> parameters		= new ColumnList<CacheParameter>();
			// The INSERT has no column list, so these nine values must stay in the column order
			// set by CreateColumnsTable.
			parameters.Add(new CacheParameter(ConnectionWrapper.s, ColumnMapper.I(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, tableName));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, ColumnMapper.u(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, ColumnMapper.q(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, ColumnMapper.G(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, typeStr));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, ColumnMapper.W(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, ColumnMapper.v(colAxis)));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, ColumnMapper.kd(colAxis)));
			ExecuteUpdate(colCatalogSQL, parameters);
		} finally {
			ReleaseConnection();
		}
	}

	private void AddCatalogTable(string tableName, string tableType) {
		OpenConnection();
		try {
			string tableCatalogSQL		= "INSERT INTO asys_tables VALUES (" +
				AddingParameterString("p1") + "," +
				AddingParameterString("p2") + "," +
				AddingParameterString("p3") + "," +
				AddingParameterString("p4") + "," +
				AddingParameterString("p5") + ")";
			ColumnList<CacheParameter> parameters	= new ColumnList<CacheParameter>();
			// The table name fills both Id and TableName, and the last two values are fixed
			// strings for catalog and schema.
			parameters.Add(new CacheParameter(ConnectionWrapper.s, tableName));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, tableName));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, tableType));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, "EvdeFen"));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, "Facebook"));
			ExecuteUpdate(tableCatalogSQL, parameters);
		} finally {
			ReleaseConnection();
		}
	}

	public void RegisterProcedure(string procName, ColumnList<ColumnInfo> axis) {
		OpenConnection();
		try {
			// The procedure row is inserted before its parameter rows, all under one outer
			// connection reference.
			AddCatalogProcedure(procName, "PROCEDURE");
			using (Cursor<ColumnInfo> parameters = axis.k()) {
				while (parameters.MoveNext()) {
					AddCatalogParameter(procName, parameters.Current);
				}
			}
		} finally {
			ReleaseConnection();
		}
	}

	private void AddCatalogParameter(string procName, ColumnInfo nda) {
		OpenConnection();
		try {
			string parameterInsertStatement		= "INSERT INTO asys_procedureparameters VALUES (" +
				AddingParameterString("p1") + "," +
				AddingParameterString("p2") + "," +
				AddingParameterString("p3") + "," +
				AddingParameterString("p4") + "," +
				AddingParameterString("p5") + "," +
				AddingParameterString("p6") + "," +
				AddingParameterString("p7") + ")";
			ColumnList<CacheParameter> parameters = new ColumnList<CacheParameter>();
			// Every value comes from nda.FP, keyed by the asys_procedureparameters column names in
			// table order.
			parameters.Add(new CacheParameter(ConnectionWrapper.s, nda.FP("Id")));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, nda.FP("ProcedureName")));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, nda.FP("ParameterName")));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, nda.FP("Ordinal")));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, nda.FP("Direction")));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, nda.FP("DataType")));
			parameters.Add(new CacheParameter(ConnectionWrapper.K, nda.FP("Scale")));
			ExecuteUpdate(parameterInsertStatement, 
				parameters);
		} finally {
			ReleaseConnection();
		}
	}

	private void AddCatalogProcedure(string procName, string procType) {
		OpenConnection();
		try {
			string procedureInsertStatement	= "INSERT INTO asys_procedures VALUES (" +
				AddingParameterString("p1") + "," +
				AddingParameterString("p2") + "," +
				AddingParameterString("p3") + ")";
			ColumnList<CacheParameter> parameters = new ColumnList<CacheParameter>();
			// procName fills both the Id and ProcedureName columns.
			parameters.Add(new CacheParameter(ConnectionWrapper.s, procName));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, procName));
			parameters.Add(new CacheParameter(ConnectionWrapper.s, procType));
			ExecuteUpdate(procedureInsertStatement, 
				parameters);
		} finally {
			ReleaseConnection();
		}
	}

	public void WriteLog(string message, int loglevel) {
		if (Log != null) {
			Log.K(message, loglevel);
		}
	}
	#endregion
}
};

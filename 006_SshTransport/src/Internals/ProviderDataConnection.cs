/*
 * Supplies the connection handle and the outermost data-access layer of the MySQL provider.
 * ProviderDataConnection builds its data access through MySqlProviderConfig. DataAccess then
 * routes each request. A column lookup or a SELECT on a table whose name starts with sys_ goes to
 * a metadata access that is built on first use. Every other request passes straight to the
 * MySqlDataAccess held by RequestExecutor.
 */
using System;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The connection handle MySQLConnection makes; the description names the provider build.
	/// </summary>
	internal sealed class ProviderDataConnection : DataConnectionHandle
	{
		public ProviderDataConnection(string description) : base(description)
		{
		}

		/// <summary>
		/// The handle passes itself in, so the data access it gets back is tied to this connection.
		/// </summary>
		protected internal override IDataAccess CreateDataAccess()
		{
			return MySqlProviderConfig.CreateDataAccess(this, DataAccessOptions.Default);
		}

		public override object GetDbOption(DbOptions option)
		{
			// Builds a new option set on each call and reads the one option from it.
			return MySqlProviderConfig.OptionBuilder.Build().Get(option);
		}
	}

	/// <summary>
	/// Runs the requests of the outer data-access layer on the provider's MySqlDataAccess.
	/// </summary>
	internal sealed class RequestExecutor
	{
		private readonly ConnectionHolder holder;
		private readonly MySqlDataAccess dataAccess;

		public RequestExecutor(ConnectionHolder holder, MySqlDataAccess dataAccess)
		{
			this.holder = holder;
			this.dataAccess = dataAccess;
		}

		public MySqlDataAccess GetDataAccess() { return dataAccess; }
	}

	/// <summary>
	/// The outermost data-access layer of a connection: a SELECT on a metadata table (sys_*) and
	/// the columns of one go to the metadata access (MySqlMetadataAccess); every other request goes
	/// to the executor's MySqlDataAccess, which GetNext gives.
	/// </summary>
	internal sealed class DataAccess : IDataAccess
	{
		private readonly IDataConnection connection;
		private readonly RequestExecutor executor;

		public DataAccess(IDataConnection connection, RequestExecutor executor)
		{
			this.connection = connection;
			this.executor = executor;
		}

		/// <summary>
		/// Goes through the executor on every call rather than caching, so the layer always uses
		/// whatever access the executor currently holds.
		/// </summary>
		private MySqlDataAccess Inner { get { return executor.GetDataAccess(); } }

		private MySqlMetadataAccess metadata;

		/// <summary>
		/// Created at the first sys_ request and reused for the rest of this layer's life, so
		/// connections that never touch metadata never build one.
		/// </summary>
		private MySqlMetadataAccess Metadata { get { return metadata ?? (metadata = new MySqlMetadataAccess(connection)); } }

		/// <summary>
		/// The prefix test ignores case and a null name is never metadata: "SYS_columns" matches,
		/// "system" does not.
		/// </summary>
		private static bool IsMetadataTable(string table) { return table != null && table.StartsWith("sys_", StringComparison.OrdinalIgnoreCase); }

		public DbOption GetDbOption() { return Inner.GetDbOption(); }
		/// <summary>
		/// The next layer down is the provider's own access, the same object every forwarding
		/// member uses.
		/// </summary>
		public IDataAccess GetNext() { return Inner; }
		public int GetIsolationLevel() { return Inner.GetIsolationLevel(); }
		public bool GetAutoCommit() { return Inner.GetAutoCommit(); }
		public CatalogInfo[] GetCatalogs() { return Inner.GetCatalogs(); }
		public SchemaInfo[] GetSchemas(string catalog) { return Inner.GetSchemas(catalog); }
		public TableInfo[] GetTables(string catalog, string schema, string table) { return Inner.GetTables(catalog, schema, table); }
		public TableInfo[] GetViews(string catalog, string schema, string view) { return Inner.GetViews(catalog, schema, view); }
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) { return IsMetadataTable(table) ? Metadata.GetColumns(catalog, schema, table) : Inner.GetColumns(catalog, schema, table); }
		public IndexInfo[] GetIndexes(string catalog, string schema, string table) { return Inner.GetIndexes(catalog, schema, table); }
		public SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return Inner.GetProcedures(catalog, schema, procedure); }
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return Inner.GetProcedureParameters(catalog, schema, procedure); }
		public IResultSet PrepareQuery(SQLQuery sqlQuery) { return Inner.PrepareQuery(sqlQuery); }
		public IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior)
		{
			// A statement that is not a SELECT has no select part, so it falls through to the
			// provider access.
			SqlQueryStatement select = sqlQuery.GetQuery().GetSelect();
			if (select != null && IsMetadataTable(select.GetTableName())) return Metadata.ExecuteQuery(sqlQuery, commandParameters, behavior);
			return Inner.ExecuteQuery(sqlQuery, commandParameters, behavior);
		}
		public void TestConnection() { Inner.TestConnection(); }
		public void Connect() { Inner.Connect(); }
		public void Disconnect() { Inner.Disconnect(); }
		public void Reset() { Inner.Reset(); }
		public void SetAutoCommit(bool commitOption) { Inner.SetAutoCommit(commitOption); }
		public void BeginTransaction() { Inner.BeginTransaction(); }
		public void CommitTransaction() { Inner.CommitTransaction(); }
		public void RollbackTransaction() { Inner.RollbackTransaction(); }
		public void SetIsolationLevel(int level) { Inner.SetIsolationLevel(level); }
	}
}

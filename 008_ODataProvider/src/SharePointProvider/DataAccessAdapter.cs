/*
 * Serves queries for a SharePoint connection by running them against a cache through CacheManager.
 * ExecuteQuery turns off primary-key enforcement in the cache options, opens the cache connection,
 * translates the parsed statement and returns either a result over an open reader or an
 * EmptyResultSet with the affected-row count, releasing the connection afterwards. Most catalog
 * methods return empty arrays, the transaction methods do nothing and auto-commit reports true;
 * GetColumns, QuoteName and GetColumnTypeName are the metadata methods that reach the cache.
 */
using System;
using System.Data;
using EvdeFen.Sql;

namespace SharePointProvider {
	internal class DataAccessAdapter : EvdeFen.Sql.IDataAccess, EvdeFen.Sql.IDataNode {
		private CacheManager cache;

		private SharePointConnection2 connection;

		public DataAccessAdapter(SharePointConnection2 conn, CacheManager cacheManager) {
			connection = conn;
			cache = cacheManager;
		}

		public EvdeFen.Sql.DbOption GetDbOption() {
			EvdeFen.Sql.DbOption option = connection.BuildDbOption();
			return option;
		}

		public void SetParent(IDataNode parent) {
		}

		public EvdeFen.Sql.IDataNode GetParent() {
			EvdeFen.Sql.IDataNode node = null;
			return node;
		}

		public void SetConnection(IDataConnection conn) {
			connection = (SharePointConnection2)conn;
		}

		/// <summary>
		/// Reports true; the transaction methods below do nothing.
		/// </summary>
		public bool GetAutoCommit() {
			bool hasAutoCommit = true;
			return hasAutoCommit;
		}

		public void SetAutoCommit(bool autoCommit) {
		}

		public void BeginTransaction() {
		}

		public void CommitTransaction() {
		}

		public void RollbackTransaction() {
		}

		public int GetIsolationLevel() {
			int level = 0;
			return level;
		}

		public void SetIsolationLevel(int level) {
		}

		public string[] GetCatalogs() {
			string[] catalogs = new string[0];
			return catalogs;
		}

		public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
			EvdeFen.Sql.SchemaInfo[] schemas = new EvdeFen.Sql.SchemaInfo[0];
			return schemas;
		}

		public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema) {
			EvdeFen.Sql.TableInfo[] tables = new EvdeFen.Sql.TableInfo[0];
			return tables;
		}

		public EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema) {
			EvdeFen.Sql.TableInfo[] views = new EvdeFen.Sql.TableInfo[0];
			return views;
		}

		public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			// The table name is bracketed with any ] doubled, so a]b becomes [a]]b]; only the
			// metadata of the result is used, and the result is closed on every path.
			EvdeFen.Sql.SqlParser parser = EvdeFen.Sql.SqlParser.Parse("SELECT * FROM [" + table.Replace("]", "]]") + "]"
				);
			EvdeFen.Sql.SQLQuery query = new EvdeFen.Sql.SQLQuery(parser, 1);
			// The behavior value is passed on as a CommandBehavior and combined with KeyInfo in
			// ExecuteSelect.
			EvdeFen.Sql.IResultSet rs = ExecuteQuery(query, null, 2
				);
			try {
				return rs.GetMetadata();
			}
			finally {
				rs.Close();
			}
		}

		public EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema) {
			EvdeFen.Sql.SpInfo[] procs = new EvdeFen.Sql.SpInfo[0];
			return procs;
		}

		public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string
			 procedure) {
			EvdeFen.Sql.SpParameterInfo[] @params = new EvdeFen.Sql.SpParameterInfo[0];
			return @params;
		}

		public EvdeFen.Sql.IResultSet PrepareQuery(SQLQuery sqlQuery) {
			EvdeFen.Sql.IResultSet rs = null;
			return rs;
		}

		//Entry point for all queries.
		public virtual EvdeFen.Sql.IResultSet ExecuteQuery(SQLQuery sqlQuery, ItemList<QueryParameter> parameters, int behavior)
		{
			CacheOptions config = cache.GetOptions();
			// Set on the shared cache options before each query, so primary keys are not enforced
			// for queries from this adapter.
			config.SetEnforcePrimaryKeys(false);
			cache.ApplyOptions(config);
			cache.OpenConnection();
			try {
				//Translate the statement and run it against the cache.
				EvdeFen.Sql.SqlParser query = sqlQuery.GetQuery();
				string sql = cache.TranslateQuery(query);
				// Row-returning statements get a result over a reader; the rest run as non-queries
				// returning only a count.
				if (ReturnsRows(query, connection)) {
					lj results = ExecuteSelect(cache, connection, sql, query.GetStatement().GetTableName(), parameters, behavior);
					return results;
				} else {
					int affected = cache.ExecuteNonQuery(sql, parameters);
					EmptyResultSet result = new EmptyResultSet(affected);
					return result;
				}
			}
			finally {
				// ExecuteSelect makes its own OpenConnection call before this release and releases
				// again only on failure.
				cache.ReleaseConnection();
			}
		}

		public void TestConnection() {
		}

		public void Connect() {
			cache.OpenConnection();
		}

		public void Disconnect() {
			cache.ReleaseConnection();
		}

		public EvdeFen.Sql.IDataAccess GetNext() {
			EvdeFen.Sql.IDataAccess d = null;
			return d;
		}

		public string QuoteName(string name) {
			// Falls back to square brackets, without escaping, when no cache connection is
			// available.
			if (cache != null && cache.GetConnection() != null) {
				return cache.GetConnection().C(name);
			}
			return "[" + name + "]";
		}

		public string GetColumnTypeName(int type, int size, int precision, int scale) {
			// Falls back to the type name Text when no cache connection is available.
			if (cache != null && cache.GetConnection() != null) {
				return cache.GetConnection().b(type, size, precision, scale);
			}
			return "Text";
		}

		private static lj ExecuteSelect(CacheManager cacheManager, SharePointConnection2 conn, string sql, string tableName, ItemList<QueryParameter> parameters, int behavior) {
			try {
				cacheManager.OpenConnection();
				// KeyInfo is added to whatever behavior flags the caller passed.
				System.Data.IDataReader reader = cacheManager.ExecuteReader(sql, (System.Data.CommandBehavior)behavior | System.Data.CommandBehavior.KeyInfo
					, parameters);
				lk visitor = new lk(conn, cacheManager, reader, tableName);
				EvdeFen.Sql.SqlParser parser = ColumnMetadataVisitor.BuildDummySelect(visitor.C());
				EvdeFen.Sql.SqlStatement select = parser.GetSelect();
				select.Accept(visitor);
				return new lj(cacheManager, reader, select, conn);
			}
			catch (Exception ex) {
				// Releases the extra connection opened above before rethrowing.
				cacheManager.ReleaseConnection();
				throw ex;
			}
		}

		private static bool ReturnsRows(EvdeFen.Sql.SqlParser parser, SharePointConnection2 conn) {
			// When parsing is skipped every statement is treated as returning rows; otherwise the
			// parser must have found a select, get-deleted, meta or memory query.
			if (conn.ShouldSkipParsing()) {
				return true;
			}
			else {
				return (parser.GetSelect() != null || parser.GetGetDeleted() != null || parser.GetMetaQuery() != null ||
					 parser.GetMemoryQuery() != null);
			}
		}
	}
}

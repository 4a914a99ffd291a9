// Stands in for the SQL executor runtime that the part's source lacks: the cache database's
// data access, which the CACHE statement writes through (CacheProvider names the ADO.NET
// provider, CacheConnection its connection string). It creates the cache table from the
// result's columns, drops, empties or widens it as the statement asks, and writes the rows with
// the cache writers; it runs statements (such as CACHE RENAME) and reads a table's columns.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	internal partial class SqlSession
	{
		/// <summary>Runs a statement (ExecuteNonQuery) and gives the rows affected.</summary>
		public int Run(string sql)
		{
			hs(null);
			using (DbCommand command = connection.CreateCommand())
			{
				command.CommandText = sql;
				command.Transaction = transaction;
				try { return command.ExecuteNonQuery(); }
				catch (Exception e) { lastError = e.Message; throw; }
			}
		}

		/// <summary>The rows of a query.</summary>
		public DataTable Read(string sql)
		{
			hs(null);
			using (DbCommand command = connection.CreateCommand())
			{
				command.CommandText = sql;
				command.Transaction = transaction;
				DataTable rows = new DataTable();
				using (DbDataReader reader = command.ExecuteReader()) rows.Load(reader);
				return rows;
			}
		}

		public string QuoteName(SqlTable table) { return Name(table); }
		public string QuoteColumn(string name) { return Quote(name); }

		/// <summary>The column type of a data type, as the table is created.</summary>
		public string TypeName(ColumnInfo column)
		{
			switch (column.GetDataType())
			{
				case ColumnInfo.DATA_TYPE_BOOLEAN: return "BOOLEAN";
				case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT: return "INTEGER";
				case ColumnInfo.DATA_TYPE_BIGINT: return "BIGINT";
				case ColumnInfo.DATA_TYPE_DOUBLE: case ColumnInfo.DATA_TYPE_FLOAT: return "DOUBLE";
				case ColumnInfo.DATA_TYPE_DECIMAL: return "DECIMAL(38, 10)";
				case ColumnInfo.DATA_TYPE_DATE: return "DATE";
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return "DATETIME";
				case ColumnInfo.DATA_TYPE_TIME: return "TIME";
				case ColumnInfo.DATA_TYPE_BINARY: return "BLOB";
				default: return column.GetColumnSize() > 0 && column.GetColumnSize() <= 255 ? "VARCHAR(" + column.GetColumnSize() + ")" : "TEXT";
			}
		}
	}

	internal sealed class CacheDataAccess : ProxyIDataAccess, IBulkTransfer, IQueryExecutor
	{
		private readonly SqlSession session;
		private readonly ILogger logger;

		public CacheDataAccess(NativeConnection2 connection, SqlSession session) : base(connection, null)
		{
			this.session = session;
			logger = connection.GetLogger();
		}

		/// <summary>The cache database of the connection's CacheProvider and CacheConnection settings.</summary>
		public static CacheDataAccess Open(NativeConnection2 connection)
		{
			string provider = connection.GetConnectionProperty("cacheprovider");
			string connectionString = connection.GetConnectionProperty("cacheconnection");
			if (ConnectionStringUtil.IsNullOrEmpty(provider) || ConnectionStringUtil.IsNullOrEmpty(connectionString))
				throw new KeywordException("CacheStatement", "No cache database: set CacheProvider and CacheConnection.");
			string lower = provider.ToLowerInvariant();
			string dialect = lower.Contains("sqlite") ? "SQLite" : lower.Contains("mysql") ? "MySQL" : "";
			return new CacheDataAccess(connection, new SqlSession(DbProviderFactories.GetFactory(provider), connectionString, dialect));
		}

		public override void Connect() { session.hs(null); }
		public override void Disconnect() { session.T().Close(); }
		public override void TestConnection() { Connect(); }
		public override void BeginTransaction() { session.BeginTransaction(); }
		public override void CommitTransaction() { session.CommitTransaction(); }
		public override void RollbackTransaction() { session.RollbackTransaction(); }

		/// <summary>The columns of a cache table (none when it doesn't exist).</summary>
		public override ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			DataTable rows;
			try { rows = session.Read("SELECT * FROM " + session.QuoteName(new SqlTable(catalog, schema, table, null)) + " WHERE 1 = 0"); }
			catch (DbException) { return new ColumnInfo[0]; }
			List<ColumnInfo> columns = new List<ColumnInfo>();
			foreach (DataColumn c in rows.Columns) columns.Add(new ColumnInfo(c.ColumnName, ColumnInfo.DATA_TYPE_VARCHAR, c.MaxLength));
			return columns.ToArray();
		}

		/// <summary>Runs a statement on the cache database: a SELECT gives its rows, others the rows affected.</summary>
		public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior)
		{
			SqlParser parser = query.GetQuery();
			string sql = parser.GetStatement() == null ? parser.GetOriginal() : session.hy(parser.GetStatement());
			if (parser.GetSelect() != null)
			{
				DataTable rows = session.Read(sql);
				SimpleList<HttpHeaderSet> list = new SimpleList<HttpHeaderSet>();
				ColumnInfo[] columns = new ColumnInfo[rows.Columns.Count];
				for (int i = 0; i < columns.Length; i++) columns[i] = new ColumnInfo(rows.Columns[i].ColumnName, ColumnInfo.DATA_TYPE_VARCHAR, 2000);
				foreach (DataRow row in rows.Rows)
				{
					HttpHeaderSet r = new HttpHeaderSet();
					foreach (DataColumn c in rows.Columns) r.setValue(c.ColumnName, row.IsNull(c) ? null : Convert.ToString(row[c], System.Globalization.CultureInfo.InvariantCulture));
					list.Add(r);
				}
				return new ResultSetWriter(list, parser.GetSelect(), null, new ColumnInfoCollection(columns));
			}
			return new EmptyResultSet(session.Run(sql));
		}

		/// <summary>
		/// Writes the rows into the table: drops it first (schema flag 1), creates it from the
		/// rows' columns (keys as the primary key), adds the columns it lacks (schema flags 58),
		/// empties it (truncate flag 1), and unless only the schema is cached (mode 1) writes the
		/// rows: insert only (Q 1), through a staging table (Q 2), else replacing rows of the same key.
		/// </summary>
		public WriteResult V(IResultSet rows, SqlTable table, WriteOptions options)
		{
			ColumnInfo[] columns = rows.GetMetadata();
			if ((options.bpm & 1) != 0) session.Drop(table);
			ColumnInfo[] existing = GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
			if (existing.Length == 0)
			{
				List<string> definitions = new List<string>();
				List<string> keys = new List<string>();
				foreach (ColumnInfo c in columns)
				{
					definitions.Add(session.QuoteColumn(c.GetColumnAlias()) + " " + session.TypeName(c));
					if (c.GetIsKey()) keys.Add(session.QuoteColumn(c.GetColumnAlias()));
				}
				if (keys.Count > 0) definitions.Add("PRIMARY KEY (" + string.Join(", ", keys.ToArray()) + ")");
				session.Run("CREATE TABLE " + session.QuoteName(table) + " (" + string.Join(", ", definitions.ToArray()) + ")");
			}
			else if ((options.bpm & 58) != 0)
			{
				foreach (ColumnInfo c in columns)
				{
					bool found = false;
					foreach (ColumnInfo e in existing) if (ConnectionStringUtil.EqualsIgnoreCase(e.GetColumnName(), c.GetColumnAlias())) found = true;
					if (!found) session.Run("ALTER TABLE " + session.QuoteName(table) + " ADD " + session.QuoteColumn(c.GetColumnAlias()) + " " + session.TypeName(c));
				}
			}
			if ((options.p & 1) != 0) session.Run("DELETE FROM " + session.QuoteName(table));
			if (options.B == 1) return new WriteResult();
			RowCacheWriter writer = options.Q == 1 ? (RowCacheWriter)new InsertCacheWriter(session, logger)
				: options.Q == 2 ? (RowCacheWriter)new TempTableCacheWriter(session, logger)
				: new UpsertCacheWriter(session, logger);
			writer.SetBatchUpdates(SupportsBatches());
			return writer.Execute(rows, table, GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName()), options);
		}

		/// <summary>Whether the provider's data adapter sends rows in batches (SQLite's doesn't).</summary>
		private bool SupportsBatches()
		{
			DbDataAdapter adapter = session.ln();
			try
			{
				adapter.UpdateBatchSize = 2;
				return true;
			}
			catch (NotSupportedException)
			{
				return false;
			}
			finally
			{
				session.p(adapter);
			}
		}
	}
}

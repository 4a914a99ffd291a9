using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The cache database the cache writers (RowCacheWriter and its Insert, Upsert and
	/// TempTable writers) write through: an ADO.NET connection of the provider a factory makes
	/// (T, also the lock its writers hold), in a SQL dialect ("SQLite", "MySQL", ...). Log levels:
	/// aqm errors, aqn warnings, aqo progress. B tells what the database keeps (hd: column sizes);
	/// ln gives a data adapter and p releases it; RE sets a command's timeout; li the parameter
	/// and identifier style of the dialect; hy writes a statement in the dialect; C converts a value
	/// for a column (flag G: dates and times as UTC); M, BeginTransaction, CommitTransaction and
	/// RollbackTransaction the session's own transaction; hs and hX bracket the writing of a
	/// table; RR creates a staging table shaped like a table, Ri moves its rows into the table,
	/// Rl and Rh build the upsert command and its rows; r is the last error of the session.
	/// </summary>
	internal partial class SqlSession {
		public const int aqm = 1;
		public const int aqn = 2;
		public const int aqo = 3;
		public const int G = 1;

		private readonly DbProviderFactory factory;
		private readonly DbConnection connection;
		private readonly string dialect;
		private DbTransaction transaction;
		private string lastError;

		public SqlSession(DbProviderFactory factory, string connectionString, string dialect) {
			this.factory = factory;
			this.dialect = dialect ?? "";
			connection = factory.CreateConnection();
			connection.ConnectionString = connectionString;
		}

		public DbConnection T() { return connection; }
		public SqlSession B() { return this; }

		/// <summary>Whether the database keeps the declared size of a column (SQLite does not).</summary>
		public bool hd() { return !IsDialect("SQLite"); }

		public DbDataAdapter ln() { return factory.CreateDataAdapter(); }

		public void p(DbDataAdapter adapter) {
			if (adapter != null) adapter.Dispose();
		}

		public void RE(DbCommand command, int timeout) {
			if (command != null && timeout > 0) command.CommandTimeout = timeout;
		}

		public RebuildOptions li() {
			if (IsDialect("MySQL")) return RebuildOptions.MySQL;
			if (IsDialect("SQLite")) return RebuildOptions.SQLite;
			return RebuildOptions.Default;
		}

		public string hy(SqlStatement statement) {
			SqlBuilder builder = SqlBuilder.CreateBuilder(dialect.Length == 0 ? null : dialect);
			builder.SetBuildOptions(li());
			builder.SetStatement(statement);
			return builder.Build();
		}

		public object C(object value, int dataType, int flags) {
			if (value == null) return DBNull.Value;
			if (value is TimeStamp) value = ((TimeStamp)value).ToDateTime();
			if ((flags & G) != 0 && value is DateTime) return ((DateTime)value).ToUniversalTime();
			return value;
		}

		public DbTransaction M() { return transaction; }

		public void BeginTransaction() {
			hs(null);
			transaction = connection.BeginTransaction();
		}

		public void CommitTransaction() {
			if (transaction == null) return;
			transaction.Commit();
			transaction.Dispose();
			transaction = null;
		}

		public void RollbackTransaction() {
			if (transaction == null) return;
			transaction.Rollback();
			transaction.Dispose();
			transaction = null;
		}

		/// <summary>Before a table is written: the connection is opened when it is closed.</summary>
		public void hs(SqlTable table) {
			if (connection.State != ConnectionState.Open) connection.Open();
		}

		/// <summary>After a table is written: nothing is held for a table, so nothing is released.</summary>
		public void hX(SqlTable table) { }

		public string r() { return lastError; }

		/// <summary>Creates the staging table shaped like the table, dropping one left behind when asked.</summary>
		public SqlTable RR(SqlTable table, SqlTable staging, bool dropExisting) {
			if (dropExisting) Execute("DROP TABLE IF EXISTS " + Name(staging));
			Execute("CREATE TABLE " + Name(staging) + " AS SELECT * FROM " + Name(table) + " WHERE 1 = 0");
			return staging;
		}

		/// <summary>Moves the rows of the staging table into the table, a row of the same key replacing the old one.</summary>
		public void Ri(SqlTable source, SqlTable target) {
			Execute(ReplaceInto() + Name(target) + " SELECT * FROM " + Name(source));
		}

		/// <summary>Drops a table.</summary>
		public void Drop(SqlTable table) {
			Execute("DROP TABLE IF EXISTS " + Name(table));
		}

		/// <summary>The upsert command of a table's columns (@p1 ... in column order) and the table of its rows.</summary>
		public DbCommand Rl(SqlTable table, ColumnInfo[] columns, out DataTable rows) {
			RebuildOptions options = li();
			DbCommand command = connection.CreateCommand();
			string names = "", values = "";
			rows = new DataTable();
			for (int i = 0; i < columns.Length; i++) {
				string parameter = new SqlValueExpression("@p" + (i + 1)).GetValueAsNamedParameter(options);
				names += (i == 0 ? "" : ", ") + Quote(columns[i].GetColumnAlias());
				values += (i == 0 ? "" : ", ") + parameter;
				DbParameter p = command.CreateParameter();
				p.ParameterName = parameter;
				p.SourceColumn = columns[i].GetColumnAlias();
				command.Parameters.Add(p);
				rows.Columns.Add(new DataColumn(columns[i].GetColumnAlias(), typeof(object)));
			}
			command.CommandText = ReplaceInto() + Name(table) + " (" + names + ") VALUES (" + values + ")";
			command.UpdatedRowSource = UpdateRowSource.None;
			return command;
		}

		public void Rh(DataTable rows, ColumnInfo[] columns, object[] values) {
			rows.Rows.Add(values);
		}

		private string ReplaceInto() {
			return IsDialect("MySQL") ? "REPLACE INTO " : "INSERT OR REPLACE INTO ";
		}

		private bool IsDialect(string name) { return string.Equals(dialect, name, StringComparison.OrdinalIgnoreCase); }

		private string Quote(string name) {
			return IsDialect("MySQL") ? "`" + name.Replace("`", "``") + "`" : "[" + name.Replace("]", "]]") + "]";
		}

		private string Name(SqlTable table) {
			return IsDialect("MySQL") ? table.GetFullName('`') : table.GetFullName('[', ']');
		}

		private void Execute(string sql) {
			hs(null);
			using (DbCommand command = connection.CreateCommand()) {
				command.CommandText = sql;
				command.Transaction = transaction;
				try {
					command.ExecuteNonQuery();
				} catch (Exception e) {
					lastError = e.Message;
					throw;
				}
			}
		}
	}

	/// <summary>
	/// What a cache writer is told: batch size (y), rows per transaction (i), the time-check
	/// column (E) and whether names compare without case (o), checks (J: 2 sizes), value handling
	/// (e: 2 cut text to the column size, 4 dates as UTC), errors (Y: 1 an oversize value fails),
	/// the id of the write's progress record (G, TransactionHelper), one transaction per batch (b),
	/// rows through a data adapter (S), the command timeout (O) and the staging table suffix (a); w
	/// is a copy. The CACHE statement also sets what is cached (B: 0 nothing, 1 the schema only,
	/// 3 a query's rows, 4 the rows GETDELETED gives), the schema handling (bpm: 1 drop the table
	/// first, 58 widen it), emptying (p: 1), how rows are written (Q: 0 replace by key, 1 insert,
	/// 2 through a staging table), names normalized (v) and cut to bpn characters, h, g and bpo.
	/// </summary>
	internal sealed class WriteOptions {
		public int y = 50;
		public int i = -1;
		public string E;
		public bool o = true;
		public int Checks;
		public int Values;
		public int Errors;
		public string G;
		public int B;
		public int bpm;
		public int p;
		public int Q;
		public bool v;
		public int bpn;
		public int h;
		public int g;
		public bool bpo;
		public bool b;
		public bool S;
		public int O;
		public string a;

		public bool J(int flag) { return (Checks & flag) != 0; }
		public bool e(int flag) { return (Values & flag) != 0; }
		public bool Y(int flag) { return (Errors & flag) != 0; }
		public WriteOptions w() { return (WriteOptions)MemberwiseClone(); }
	}

	/// <summary>The progress of a write: the rows written so far and whether it was stopped.</summary>
	internal sealed class WriteProgress {
		public long Rows;
		public bool Cancelled;
	}

	/// <summary>What a write gave: the rows written (bpl), the latest time-check value (w), its failure (n); Q adds another result's rows.</summary>
	internal sealed class WriteResult {
		public int bpl;
		public TimeStamp w;
		public Exception n;
		public void Q(WriteResult other) { if (other != null) bpl += other.bpl; }
	}

	/// <summary>Who watches a cache writer.</summary>
	internal interface WriteObserver {
	}

	/// <summary>The index of a column by name (B, -1 for none), and dropping a cache table (B).</summary>
	internal static class ColumnLookup {
		public static int B(ColumnInfo[] columns, string name, bool ignoreCase) {
			if (columns == null || name == null) return -1;
			for (int i = 0; i < columns.Length; i++)
				if (string.Equals(columns[i].GetColumnAlias() ?? columns[i].GetColumnName(), name, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal)) return i;
			return -1;
		}

		public static void B(SqlSession session, SqlTable table) { session.Drop(table); }
	}
}

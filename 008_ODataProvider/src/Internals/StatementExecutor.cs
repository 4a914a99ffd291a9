using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// One statement a command runs on the data connection (azl, also read as connection): the
	/// parsed query (t, statement), its command type (H), parameters (w, parameters) and behaviour
	/// (Q), the table it names (E). Execute checks the provider's capabilities (ValidateProvider),
	/// binds the table (EM) and gets the result (EB); by default a statement goes through the data
	/// access chain, a sync, empty, KILL or RESET statement to its own step. The operations of
	/// other statement kinds override these steps.
	/// </summary>
	internal class StatementExecutor : IDisposable
	{
		/// <summary>Bits of GetExecutionState: the connection must be opened; the runtime key must be valid.</summary>
		public const int OPEN_CONNECTION = 2;
		public const int VALIDATE_KEY = 4;

		protected internal SharePointConnection2 azl;
		protected internal SqlParser t;
		protected internal int H;
		protected internal QueryParameterCollection w = new QueryParameterCollection();
		protected internal int Q;
		protected internal SqlTable E;
		protected internal SQLQuery azo;
		/// <summary>Whether the provider's capabilities are checked before running.</summary>
		protected internal bool r = true;
		private IResultSet lastResult;

		protected internal SqlParser statement { get { return t; } set { t = value; } }
		protected internal SharePointConnection2 connection { get { return azl; } set { azl = value; } }
		protected internal QueryParameterCollection parameters { get { return w; } set { w = value; } }

		/// <summary>Sets up the statement for the connection, command type and parsed text.</summary>
		internal void Initialize(SharePointConnection2 source, int commandType, SqlParser query)
		{
			azl = source;
			H = commandType;
			SetParsedSQL(query);
		}

		public SqlParser GetQuery() { return t; }

		public void SetParsedSQL(SqlParser query)
		{
			t = query;
			SqlStatement parsed = query == null ? null : query.GetStatement();
			E = parsed == null ? null : parsed.GetTable();
		}

		public int GetCommandType() { return H; }

		public void SetType(int commandType) { H = commandType; }

		public void SetCommandBehavior(int behavior) { Q = behavior; }

		public SharePointConnection2 GetSource() { return azl; }

		public void SetSource(SharePointConnection2 source) { azl = source; }

		/// <summary>Every statement runs on an open connection and behind the runtime key check.</summary>
		public virtual int GetExecutionState() { return OPEN_CONNECTION | VALIDATE_KEY; }

		/// <summary>The table the reader's schema table is named after: the one a query reads, else none.</summary>
		public SqlTable GetOutputColumnAlias()
		{
			return t == null || t.GetSelect() == null ? null : t.GetSelect().GetTable();
		}

		/// <summary>The token a running statement can be cancelled by; statements here run to their end.</summary>
		public object GetCancelToken() { return null; }

		/// <summary>Checks the statement against the provider before it is bound.</summary>
		public void BuildBrowsableSchema()
		{
			if (t != null && t.failedParseException != null) throw t.failedParseException;
		}

		public void Prepare()
		{
			BuildBrowsableSchema();
			ValidateProvider();
		}

		public IResultSet Execute(QueryParameterCollection queryParameters)
		{
			w = queryParameters ?? new QueryParameterCollection();
			return Execute();
		}

		public virtual IResultSet Execute()
		{
			BuildBrowsableSchema();
			ValidateProvider();
			Eo();
			EM();
			OnStart();
			azo = new SQLQuery(t, H, null, null);
			lastResult = ApplyResult(EB());
			return lastResult;
		}

		/// <summary>Compile: on a read-only connection (the Readonly setting) only queries run; procedures check it themselves.</summary>
		protected internal virtual void ValidateProvider()
		{
			Ey();
		}

		/// <summary>The checks of the provider every statement passes.</summary>
		protected internal void Ey()
		{
			if (azl == null) throw ErrorFactory2.Create("EvdeFenStatement", "The statement has no connection.");
			if (azl.GetBoolProperty("readonly", false) && !azl.GetQueryPassthrough() && t != null && t.GetStatement() != null
				&& !(t.GetStatement() is SqlQueryStatement) && t.GetStatementType() != StatementType.EXEC)
			{
				throw ErrorFactory2.Create("ExecuteException", "The read-only data source supports only SELECT queries.");
			}
		}

		/// <summary>Prepares the parameters: each parameter of the statement needs a value given.</summary>
		protected internal virtual void Eo()
		{
			foreach (SqlValueExpression marker in t == null ? new SqlCollection<SqlValueExpression>() : t.GetParameterList())
			{
				QueryParameter parameter = ColumnProvider.i(w, marker);
				if (parameter == null) throw ErrorFactory2.Create("CommandException", "Unable to bind the parameter: {0}.", marker.GetParameterName());
				marker.UpdateValue(new SqlValue(parameter.GetDataType(), parameter.GetOriginalValue()));
			}
		}

		/// <summary>BindTable: the table the statement names.</summary>
		protected internal virtual void EM()
		{
			Z();
		}

		/// <summary>Binds the table the statement names.</summary>
		protected internal void Z()
		{
			SqlStatement parsed = t == null ? null : t.GetStatement();
			if (parsed != null && parsed.GetTable() != null) E = parsed.GetTable();
		}

		/// <summary>The command behavior.</summary>
		public int GetBehavior() { return Q; }

		protected internal virtual void OnStart() { }

		protected internal virtual IResultSet ApplyResult(IResultSet result) { return result; }

		/// <summary>The count of rows the last run changed (its result's).</summary>
		public virtual int GetAffectedRows() { return Et(); }

		protected internal int Et() { return lastResult == null ? -1 : lastResult.GetRowsAffected(); }

		/// <summary>GetResultSet: the statement's own step by its kind, else the data access chain.</summary>
		protected internal virtual IResultSet EB()
		{
			switch (t == null ? StatementType.UNKNOWN : t.GetStatementType())
			{
				case StatementType.XML: return ExecuteSyncBlocks();
				case StatementType.KILL: return ExecuteKill();
				case StatementType.RESET: return ExecuteReset();
				case StatementType.UNKNOWN: return ExecuteEmpty();
			}
			return h().ExecuteQuery(azo ?? new SQLQuery(t, H, null, null), w, Q);
		}

		protected internal virtual IResultSet ExecuteSyncBlocks() { return h().ExecuteQuery(azo, w, Q); }
		protected internal virtual IResultSet ExecuteKill() { return h().ExecuteQuery(azo, w, Q); }
		protected internal virtual IResultSet ExecuteReset() { return h().ExecuteQuery(azo, w, Q); }
		protected internal virtual IResultSet ExecuteEmpty() { return h().ExecuteQuery(azo, w, Q); }

		/// <summary>The data access chain of the connection.</summary>
		protected internal IDataAccess h()
		{
			return azl.GetDataAccess();
		}

		/// <summary>Whether the named provider option is set on the connection.</summary>
		protected internal bool T(string option)
		{
			return azl != null && azl.GetBoolProperty(option, false);
		}

		/// <summary>The obfuscated names the batch code calls: SetType, SetSource, SetParsedSQL, Prepare, Execute.</summary>
		public void G(int commandType) { SetType(commandType); }
		public void m(SharePointConnection2 source) { SetSource(source); }
		public void EE(SqlParser query) { SetParsedSQL(query); }
		public void Ef() { Prepare(); }
		public IResultSet Eg(QueryParameterCollection queryParameters) { return Execute(queryParameters); }

		public void Dispose()
		{
			if (lastResult != null)
			{
				try { lastResult.Close(); } catch (Exception) { }
				lastResult = null;
			}
		}
	}

	/// <summary>
	/// Makes the statement of a command for the data connection: the operation that fits the
	/// statement's kind, set up with the parsed text.
	/// </summary>
	internal class ExecutionTypes
	{
		public StatementExecutor GetStatement(SharePointConnection2 connection, int commandType, string commandText)
		{
			string text = commandText ?? "";
			SqlParser parsed;
			if (commandType == (int)System.Data.CommandType.StoredProcedure && !text.TrimStart().StartsWith("EXEC", StringComparison.OrdinalIgnoreCase))
			{
				SqlParser exec = SqlParser.Parse("EXEC " + text);
				parsed = new SqlParser(text, exec.GetStatement(), exec.GetStatementType());
			}
			else
			{
				parsed = SqlParser.Parse(text);
			}
			StatementExecutor executor = Create(parsed);
			executor.Initialize(connection, commandType, parsed);
			return executor;
		}

		/// <summary>The operation of a statement kind: the write, DDL, updategram, KILL and RESET operations; the data access chain for the rest.</summary>
		protected virtual StatementExecutor Create(SqlParser parsed)
		{
			switch (parsed.GetStatementType())
			{
				case StatementType.INSERT: return new InsertCommand();
				case StatementType.UPDATE: return new DataCommand();
				case StatementType.DELETE: return new DeleteCommand2();
				case StatementType.UPSERT: return new UpsertCommand();
				case StatementType.CREATE: return new CreateTableCommand();
				case StatementType.DROP: return new DropTableCommand();
				case StatementType.ALTERTABLE: return new AlterTableCommand();
				case StatementType.XML: return new UpdategramExecutor();
				case StatementType.KILL: return new KillStatementOperation();
				case StatementType.RESET: return new ResetStatementOperation();
				case StatementType.EXEC: return new ExecProcedureCommand();
			}
			return new StatementExecutor();
		}
	}
}

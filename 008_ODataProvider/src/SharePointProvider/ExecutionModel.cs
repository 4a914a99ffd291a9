/*
 * Wrapper around an inner data access object: it runs SELECT queries itself and forwards
 * everything else to the inner object. For a SELECT, an inner IQueryEvaluation may take the whole
 * query, or may mark the parts it cannot handle in a StatementGrouper. The rest is run by a
 * ResultSetReader, which is given this instance as its factory. SetConnection must come before any
 * query, because it stores the connection the readers use and registers the aggregates on it.
 * Metadata and transaction calls go through overridable Core hooks.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider
{
	internal class ExecutionModel : JoinFactory, IDataAccess, IDataNode
	{
		/// <summary>
		/// Next data access object in the chain. It is null only when a subclass uses the protected
		/// constructor.
		/// </summary>
		private IDataAccess inner;

		private IDataConnection connection;

		/// <summary>
		/// Cached at construction and used by ShouldDelegate.
		/// </summary>
		private bool innerIsFactory;

		private IDataNode parent;

		/// <summary>
		/// Sets this instance as the inner object's parent. The guards reject a null inner object
		/// and wrapping this same instance.
		/// </summary>
		public ExecutionModel(IDataAccess access)
		{
			this.inner = access;
			this.inner.SetParent(this);
			Guard.Require(this.inner != null, "You should pass data source instance to ExecModel c-tor");
			Guard.Require(this.inner != this, "When class is inherited, you cannot use 'this' instance as argument value in c-tor. You should override ExecModel methods instead.");
			this.innerIsFactory = (this.inner is JoinFactory);
		}

		protected ExecutionModel()
		{
			this.inner = null;
		}

		/// <summary>
		/// Non-union statements go to the inner factory when the inner object is one. Unions, and
		/// every statement when it is not a factory, are built here.
		/// </summary>
		public virtual IJoinStage CreateNode(SqlStatement statement, bool option, int level, int start, int count, int offset, SqlTable table, int position, JoinType joinType)
		{
			return this.ShouldDelegate(statement) ? ((JoinFactory)this.inner).CreateNode(statement, option, level, start, count, offset, table, position, joinType) : this.CreateLocalNode(statement, option, level, start, count, offset, table, position, joinType);
		}

		private IJoinStage CreateLocalNode(SqlStatement statement, bool option, int level, int start, int count, int offset, SqlTable table, int position, JoinType joinType)
		{
			IJoinStage result;
			// A union gets a reader over the union statement. A plain table gets a TableQueryNode
			// that queries it through the inner access.
			bool flag = statement is SqlSelectUnionStatement;
			if (flag)
			{
				SqlSelectUnionStatement union = (SqlSelectUnionStatement)statement;
				result = new UnionResultSetReader(this.connection, this.inner, this, option, level, start, count, offset, union, position, joinType);
			}
			else
			{
				result = new TableQueryNode(this.connection, this.inner, this, option, level, start, count, offset, table, position, joinType);
			}
			return result;
		}

		public void SetParent(IDataNode node)
		{
			this.parent = node;
		}

		public IDataNode GetParent()
		{
			return this.parent;
		}

		/// <summary>
		/// The inner object receives the same connection first. COUNT, AVG, SUM, MIN and MAX are
		/// registered here, so they exist only after this call.
		/// </summary>
		public virtual void SetConnection(IDataConnection connection)
		{
			bool hasInner = this.inner != null;
			if (hasInner)
			{
				this.inner.SetConnection(connection);
			}
			this.connection = connection;
			this.connection.RegisterFunction(new CountFunction());
			this.connection.RegisterFunction(new AverageFunction());
			this.connection.RegisterFunction(new SumFunction());
			this.connection.RegisterFunction(new MinFunction());
			this.connection.RegisterFunction(new MaxFunction());
		}

		public virtual void Connect()
		{
			// Connect and Disconnect forward without a guard.
			this.inner.Connect();
		}

		public virtual void Disconnect()
		{
			this.inner.Disconnect();
		}

		public virtual IDataAccess GetNext()
		{
			return this.inner;
		}

		public IResultSet RunQuery(SqlQueryStatement statement, ItemList<QueryParameter> parameters, int options, StatementGrouper grouper)
		{
			// Only SELECT and SELECT UNION statements can run locally. The error text includes the
			// rebuilt SQL.
			bool flag = !StatementChecks.IsSelectStatement(statement);
			if (flag)
			{
				throw new Exception("Provider doesn't support query: " + SqlBuilder.CreateBuilder().Build(statement));
			}
			// The reader gets the connection, this instance and the parameters, and it is executed
			// before being returned.
			ResultSetReader reader = new ResultSetReader(this.connection, this, parameters);
			reader.Execute(statement, grouper);
			return reader;
		}

		/// <summary>
		/// Non-SELECT queries, and SELECTs that an inner JoinFactory should build, go straight to
		/// the inner object; they throw if there is none. Other SELECTs are offered to an inner
		/// IQueryEvaluation. Complete hands the whole query to the inner object. Partial regroups
		/// the unsupported elements around the inner's executable query. Any other answer leaves
		/// the grouper unchanged, and RunQuery then runs the select locally.
		/// </summary>
		public IResultSet ExecuteQuery(SQLQuery query, ItemList<QueryParameter> parameters, int options)
		{
			bool flag = !StatementChecks.IsSelectQuery(query) || this.ShouldDelegate(query.GetQuery().GetStatement());
			IResultSet result;
			if (flag)
			{
				flag = (this.inner == null);
				if (flag)
				{
					throw new Exception("Provider doesn't support query: " + query.GetQuery().GetOriginal());
				}
				result = this.inner.ExecuteQuery(query, parameters, options);
			}
			else
			{
				SqlQueryStatement select = query.GetQuery().GetSelect();
				StatementGrouper grouper = new StatementGrouper(query.GetQuery().GetStatement());
				flag = (this.inner != null && this.inner is IQueryEvaluation);
				if (flag)
				{
					IQueryEvaluationResult queryEvaluationResult = ((IQueryEvaluation)this.inner).CanExecute(query);
					ResultInfo resultInfo = queryEvaluationResult.GetResultInfo();
					if (resultInfo == ResultInfo.Complete)
					{
						return this.inner.ExecuteQuery(query, parameters, options);
					}
					if (resultInfo == ResultInfo.Partial)
					{
						grouper.Regroup(queryEvaluationResult.GetUnsupportedElements(), queryEvaluationResult.GetExecutableQuery());
					}
				}
				result = this.RunQuery(select, parameters, options, grouper);
			}
			return result;
		}

		private bool ShouldDelegate(SqlStatement statement)
		{
			// With an inner JoinFactory, a plain SELECT is delegated but a UNION is still handled
			// here.
			return this.innerIsFactory && !(statement is SqlSelectUnionStatement);
		}

		public IResultSet PrepareQuery(SQLQuery query)
		{
			// Always returns null here.
			return null;
		}

		public DbOption GetDbOption()
		{
			return this.GetDbOptionCore();
		}

		public TableInfo[] GetViews(string catalog, string schema)
		{
			return this.GetViewsCore(catalog, schema);
		}

		public string[] GetCatalogs()
		{
			return this.GetCatalogsCore();
		}

		public SchemaInfo[] GetSchemas(string catalog)
		{
			return this.GetSchemasCore(catalog);
		}

		public void TestConnection()
		{
			this.TestConnectionCore();
		}

		public bool GetAutoCommit()
		{
			return this.GetAutoCommitCore();
		}

		public void SetAutoCommit(bool autoCommit)
		{
			this.SetAutoCommitCore(autoCommit);
		}

		public void BeginTransaction()
		{
			this.BeginTransactionCore();
		}

		public void CommitTransaction()
		{
			this.CommitTransactionCore();
		}

		public void RollbackTransaction()
		{
			this.RollbackTransactionCore();
		}

		public int GetIsolationLevel()
		{
			return this.GetIsolationLevelCore();
		}

		public void SetIsolationLevel(int level)
		{
			this.SetIsolationLevelCore(level);
		}

		public TableInfo[] GetTables(string catalog, string schema)
		{
			return this.GetTablesCore(catalog, schema);
		}

		public ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			return this.GetColumnsCore(catalog, schema, table);
		}

		public SpInfo[] GetProcedures(string catalog, string schema)
		{
			return this.GetProceduresCore(catalog, schema);
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			return this.GetProcedureParametersCore(catalog, schema, procedure);
		}

		/// <summary>
		/// Each Core hook forwards to the inner object. With no inner object, the Guard names the
		/// hook a subclass must override.
		/// </summary>
		protected virtual DbOption GetDbOptionCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onGetDbOption");
			return this.inner.GetDbOption();
		}

		protected virtual bool GetAutoCommitCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onGetAutoCommit");
			return this.inner.GetAutoCommit();
		}

		protected virtual void SetAutoCommitCore(bool autoCommit)
		{
			Guard.Require(this.inner != null, "You should override the method: onSetAutoCommit");
			this.inner.SetAutoCommit(autoCommit);
		}

		protected virtual void BeginTransactionCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onBeginTransaction");
			this.inner.BeginTransaction();
		}

		protected virtual void CommitTransactionCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onCommitTransaction");
			this.inner.CommitTransaction();
		}

		protected virtual void RollbackTransactionCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onRollbackTransaction");
			this.inner.RollbackTransaction();
		}

		protected virtual int GetIsolationLevelCore()
		{
			Guard.Require(this.inner != null, "You should override the method: onGetIsolationLevel");
			return this.inner.GetIsolationLevel();
		}

		protected virtual void SetIsolationLevelCore(int level)
		{
			Guard.Require(this.inner != null, "You should override the method: onSetIsolationLevel");
			this.inner.SetIsolationLevel(level);
		}

		protected virtual TableInfo[] GetTablesCore(string catalog, string schema)
		{
			Guard.Require(this.inner != null, "You should override the method: onGetTables");
			return this.inner.GetTables(catalog, schema);
		}

		protected virtual ColumnInfo[] GetColumnsCore(string catalog, string schema, string table)
		{
			Guard.Require(this.inner != null, "You should override the method: onGetColumns");
			return this.inner.GetColumns(catalog, schema, table);
		}

		protected virtual SpInfo[] GetProceduresCore(string catalog, string schema)
		{
			Guard.Require(this.inner != null, "You should override the method: onGetProcedures");
			return this.inner.GetProcedures(catalog, schema);
		}

		protected virtual SpParameterInfo[] GetProcedureParametersCore(string catalog, string schema, string procedure)
		{
			Guard.Require(this.inner != null, "You should override the method: onGetProcedureParameters");
			return this.inner.GetProcedureParameters(catalog, schema, procedure);
		}

		public virtual TableInfo[] GetViewsCore(string catalog, string schema)
		{
			Guard.Require(this.inner != null, "You should override the method: onGetViews");
			return this.inner.GetViews(catalog, schema);
		}

		/// <summary>
		/// Unlike the guarded hooks, these three forward without checking for an inner object.
		/// </summary>
		public virtual string[] GetCatalogsCore()
		{
			return this.inner.GetCatalogs();
		}

		public virtual SchemaInfo[] GetSchemasCore(string catalog)
		{
			return this.inner.GetSchemas(catalog);
		}

		public virtual void TestConnectionCore()
		{
			this.inner.TestConnection();
		}

		/// <summary>
		/// Type checks that decide between local execution and delegation.
		/// </summary>
		private sealed class StatementChecks
		{
			public static bool IsSelectQuery(SQLQuery query)
			{
				// Checks the parsed statement type, whereas IsSelectStatement checks the
				// statement's class.
				return query.GetQuery().GetStatementType().CompareTo(StatementType.SELECT) == 0;
			}

			public static bool IsSelectStatement(SqlStatement statement)
			{
				return statement is SqlSelectStatement || statement is SqlSelectUnionStatement;
			}
		}
	}
}

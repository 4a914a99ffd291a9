using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The options of each schema (the ProviderOptionsExtensionClass the connection creates, attaches
	/// and initializes): Initialize registers a builder under a schema name (Y), GetSchemaName names the
	/// connection's schema, and the connection's options are those of that schema, else the
	/// provider's (ConfigAccess.v).
	/// </summary>
	internal abstract class ProviderOptionsExtension : IProviderOptionsExtension, ISupportConnection
	{
		private readonly Dictionary<string, DbOptionBuilder> schemas = new Dictionary<string, DbOptionBuilder>(StringComparer.OrdinalIgnoreCase);
		private IDataConnection connection;

		public abstract void Initialize();

		/// <summary>Registers the options of the schema.</summary>
		protected internal void Y(string schema, DbOptionBuilder options) { schemas[schema] = options; }

		protected internal virtual string GetSchemaName() { return ""; }

		public IDataConnection GetDataConnection() { return connection; }

		public void SetConnection(IDataConnection connection) { this.connection = connection; }

		IDataConnection ISupportConnection.GetConnection() { return connection; }

		public object GetConfig(DbOptions option)
		{
			DbOptionBuilder options;
			return (schemas.TryGetValue(GetSchemaName() ?? "", out options) ? options : ConfigAccess.v).GetConfigAsObject(option);
		}
	}

	/// <summary>
	/// The steps of the query evaluation under the names the REST schema's evaluation
	/// (QueryCapabilityEvaluator) overrides: the statement, a WHERE expression, an ORDER BY item, a
	/// select column, a sub-expression, the condition, paging and client-side evaluation. Each
	/// accepts by default.
	/// </summary>
	internal partial class QueryEvaluatorBase
	{
		/// <summary>The default answer for an ORDER BY item and for client-side evaluation.</summary>
		protected internal bool bdg = true, bdh = true;

		protected internal virtual IQueryEvaluationResult Evaluate(SqlQueryStatement statement) { return this.EvaluateStatement(statement); }

		protected internal virtual bool ValidateExpression(SqlExpression expression) { return true; }

		protected internal virtual bool ValidateOrderSpec(SqlOrderSpec orderSpec) { return this.bdg; }

		protected internal virtual bool ValidateColumn(SqlColumn column) { return true; }

		protected internal virtual bool ValidateSubExpression(SqlExpression expression) { return true; }

		protected internal virtual bool ValidateCondition(SqlConditionNode condition) { return true; }

		protected internal virtual bool AllowsPaging(SqlExpression expression) { return true; }

		protected internal virtual bool AllowsClientSideEvaluation(SqlExpression expression) { return this.bdh; }
	}
}

using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The functions a connection resolves in queries, by name without regard to case: those
	/// registered on the connection (RegisterFunction), then those of the registry it was cloned from,
	/// then those registered for every connection (SharePointConnection.RegisterFunction), which
	/// count only when the connection allows custom functions (AllowCustomFunctions).
	/// </summary>
	internal sealed class FunctionRegistry : IFunctionResolver
	{
		private static readonly Dictionary<string, IFunction> global = new Dictionary<string, IFunction>(StringComparer.OrdinalIgnoreCase);

		private readonly ConnectionBase connection;
		private readonly FunctionRegistry parent;
		private readonly Dictionary<string, IFunction> functions = new Dictionary<string, IFunction>(StringComparer.OrdinalIgnoreCase);
		private bool allowCustom;

		public FunctionRegistry(ConnectionBase connection) : this(connection, null) { }

		public FunctionRegistry(ConnectionBase connection, FunctionRegistry parent)
		{
			this.connection = connection;
			this.parent = parent;
			if (parent != null) allowCustom = parent.allowCustom;
		}

		/// <summary>Registers the function for every connection.</summary>
		public static void K(IFunction function)
		{
			if (function == null) throw new ArgumentNullException("function");
			lock (global) global[function.GetName()] = function;
		}

		/// <summary>Registers the function on this connection.</summary>
		public void W(IFunction function)
		{
			if (function == null) throw new ArgumentNullException("function");
			lock (functions) functions[function.GetName()] = function;
		}

		/// <summary>Whether the functions registered for every connection may be used.</summary>
		public void Y(bool allow)
		{
			allowCustom = allow;
		}

		/// <summary>The resolver for the statement: the connection's own.</summary>
		public IFunctionResolver h(SqlStatement statement)
		{
			return this;
		}

		public void Register(IFunction function)
		{
			W(function);
		}

		public IFunction GetRegisteredFunction(string name, int searchOptions)
		{
			if (name == null) return null;
			IFunction function;
			lock (functions)
				if (functions.TryGetValue(name, out function)) return function;
			if (parent != null)
			{
				function = parent.GetRegisteredFunction(name, searchOptions);
				if (function != null) return function;
			}
			if (allowCustom)
				lock (global)
					if (global.TryGetValue(name, out function)) return function;
			return null;
		}

		public IFunction ResolveFunction(SqlFormulaColumn formula)
		{
			return formula == null ? null : GetRegisteredFunction(formula.GetColumnName(), 0);
		}

		/// <summary>The function of a formula as the resolver (of the connection or the statement) finds it; none without a resolver.</summary>
		public static IFunction ResolveFunction(IFunctionResolver resolver, object context, string tableName, SqlStatement statement, SqlFormulaColumn formula, string resolverName)
		{
			return resolver == null ? null : resolver.ResolveFunction(formula);
		}

		public bool IsServerSideFunction(string tableName, SqlFormulaColumn formula)
		{
			IFunction function = ResolveFunction(formula);
			return function != null && function.IsServerSideFunction();
		}
	}
}

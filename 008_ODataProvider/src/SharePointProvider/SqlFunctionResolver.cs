/*
 * Rewrites the column lists of a parsed SQL statement and resolves SQL function names for the
 * SharePoint provider. SqlColumnRewriter gathers the statement's columns when it is built. Then,
 * as a visitor, it replaces aliases in ORDER BY, GROUP BY and HAVING with the formula they name.
 * In the select list it swaps formulas not run on the server, and operation columns, for what
 * ColumnHelper.s returns, and drops constants. To decide where a formula runs it asks an
 * IFunctionResolver such as SqlFunctionResolver, which searches local, global and registered
 * tables under a mode read from configuration. ParameterBinderProxy forwards handler calls to the
 * connection's data-access chain, and SqlDialectBase supplies default dialect answers.
 */
namespace SharePointProvider {

	using System;



/// <summary>
/// Select-list snapshot and resolver are fixed at construction; the base SqlModifier sets _clause
/// and _statement while it walks, and these overrides branch on them.
/// </summary>
internal class SqlColumnRewriter : EvdeFen.Sql.SqlModifier {
	private EvdeFen.Sql.IFunctionResolver functionResolver;
	private EvdeFen.Sql.DbOption options;
	/// <summary>
	/// Holds general and constant columns of the select list; formulaColumns holds formula columns;
	/// any other column kind goes in neither.
	/// </summary>
	private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns;
	private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlFormulaColumn> formulaColumns;
	private EvdeFen.Sql.SqlParser parser;

	public SqlColumnRewriter(EvdeFen.Sql.SqlParser parser, EvdeFen.Sql.IFunctionResolver resolver, EvdeFen.Sql.DbOption options) {
		functionResolver = resolver;
		this.options = options;
		this.parser = parser;
		// Columns are gathered once here, so later changes to the parser's statement are not seen
		// by this rewriter.
		CollectColumns();
	}

	private void CollectColumns() {
		this.columns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
		formulaColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlFormulaColumn>();
		EvdeFen.Sql.SqlColumn column;
		// The enumerator is disposed in the finally block even if Add throws.
		EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> enumerator = parser.GetStatement().GetColumns().GetEnumerator();
		try {
			while (enumerator.MoveNext()) {
			column = enumerator.Current;
			if (column is EvdeFen.Sql.SqlGeneralColumn) {
			this.columns.Add(column);
			} else if (column is EvdeFen.Sql.SqlFormulaColumn) {
			formulaColumns.Add((EvdeFen.Sql.SqlFormulaColumn)column);
			} else if (column is EvdeFen.Sql.SqlConstantColumn) {
			this.columns.Add(column);
			}
			}
		} finally {if (enumerator != null) enumerator.Dispose();}
	}

	private bool ShouldResolveAliases() {
		// Aliases are handled here only when the DbOption says the source does not resolve them
		// itself.
		bool resolve = !options.GetSourceResolvesAliases();
		return resolve;
	}

	private bool IsServerSideFunction(string tableName, EvdeFen.Sql.SqlFormulaColumn column) {
		// The formula's column name is passed as the function name.
		bool serverSide = functionResolver.IsServerSideFunction(tableName, column.GetColumnName());
		return serverSide;
	}

	/// <summary>
	/// In the COLUMNS clause a column goes through ColumnHelper.T only when aliases are handled
	/// locally. In ORDER BY, GROUP BY and HAVING, a general column whose name equals a formula's
	/// alias becomes that formula: ORDER BY t, with a select-list formula aliased t, sorts by the
	/// formula itself. Any other clause returns the column unchanged.
	/// </summary>
	protected override EvdeFen.Sql.SqlColumn Visit(EvdeFen.Sql.SqlColumn column) {
		if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS) {
		if (this.ShouldResolveAliases()) {
		column = ColumnHelper.T(column, this.columns);
		}
		} else if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.ORDERBY || _clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.GROUPBY || _clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.HAVING) {
		bool found = false;
		EvdeFen.Sql.SqlFormulaColumn match = null;
		if (column is EvdeFen.Sql.SqlGeneralColumn) {
		EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlFormulaColumn> enumerator = formulaColumns.GetEnumerator();
		try {
			while (enumerator.MoveNext()) {
			EvdeFen.Sql.SqlFormulaColumn formula;
			formula = enumerator.Current;
			// The first formula with a matching alias wins; a formula without an alias is never
			// matched.
			if (formula.HasAlias() && StringUtil.Equals2(formula.GetAlias(), column.GetColumnName())) {
			found = true;
			match = formula;
			break;
			}
			}
		} finally {if (enumerator != null) enumerator.Dispose();}
		}
		// A matched formula is returned as is, even when aliases are handled locally.
		if (found) {
			column = match;
		} else if (this.ShouldResolveAliases()) {
			column = ColumnHelper.T(column, this.columns);
			if (column.HasAlias()) {
				// An alias left on the returned column is removed before it is used in ORDER BY,
				// GROUP BY or HAVING.
				column = RemoveAlias(column);
			}
		}
		}
		return column;
	}

	/// <summary>
	/// Only ORDER BY specs that wrap a plain column are handled; any other expression is returned
	/// untouched.
	/// </summary>
	protected override EvdeFen.Sql.SqlOrderSpec Visit(EvdeFen.Sql.SqlOrderSpec spec) {
		if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.ORDERBY) {
		if (spec.GetExpr() is EvdeFen.Sql.SqlColumn) {
		EvdeFen.Sql.SqlColumn original, visited;
		original = (EvdeFen.Sql.SqlColumn)spec.GetExpr();
		visited = Visit((EvdeFen.Sql.SqlColumn)spec.GetExpr());
		// Reference comparison: the spec is rebuilt, keeping order and both nulls flags, only when
		// the column visit returned a new object. Otherwise the same instance comes back, which
		// the collection visitor reads as unchanged.
		if ((object) original != (object) visited) {
		spec = new EvdeFen.Sql.SqlOrderSpec(visited, spec.GetOrder(), spec.IsNullsFirst(), spec.HasNulls());
		}
		}
		}
		return spec;
	}

	/// <summary>
	/// Builds a new collection but returns the original instance when no item changed, so callers
	/// can detect a rewrite by reference. Columns are visited and, in the select list, may expand
	/// into several columns or vanish. Order specs are visited. Every other item is copied as is.
	/// </summary>
	protected override EvdeFen.Sql.SqlCollection<T> Visit<T>(EvdeFen.Sql.SqlCollection<T> items) {
		EvdeFen.Sql.SqlCollection<T> result = new EvdeFen.Sql.SqlCollection<T>();
		bool changed = false;
		EvdeFen.Sql.SqlCollectionEnum<T> enumerator = items.GetEnumerator();
		try {
			while (enumerator.MoveNext()) {
				T item;
				item = enumerator.Current;
				if (item is EvdeFen.Sql.SqlColumn) {
					EvdeFen.Sql.SqlColumn column;
					column = Visit((EvdeFen.Sql.SqlColumn)(object)item);
					if ((object)column != (object)item) {
						changed = true;
					}
					if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS && column is EvdeFen.Sql.SqlFormulaColumn) {
						// A formula the resolver does not place on the server is replaced by the
						// columns ColumnHelper.s returns; a server-side formula is kept whole.
						if (!this.IsServerSideFunction(_statement.GetTableName(), (EvdeFen.Sql.SqlFormulaColumn)column)) {
							EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> expanded;
							expanded = ColumnHelper.s(column, this.columns);
							EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> expandedEnumerator = expanded.GetEnumerator();
							try {
								while (expandedEnumerator.MoveNext()) {
									result.Add ((T)(object)expandedEnumerator.Current);
								}
							} finally {if (expandedEnumerator != null) expandedEnumerator.Dispose();}
							changed = true;
						} else {
							result.Add ((T)(object)column);
						}
					} else if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS && column is EvdeFen.Sql.SqlOperationColumn) {
						EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> expanded;
						expanded = ColumnHelper.s(column, this.columns);
						EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.SqlColumn> operandEnumerator = expanded.GetEnumerator();
						try {
							while (operandEnumerator.MoveNext()) {
								result.Add ((T)(object)operandEnumerator.Current);
							}
						} finally {if (operandEnumerator != null) operandEnumerator.Dispose();}
						changed = true;
					} else if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS && column is EvdeFen.Sql.SqlConstantColumn) {
						// A constant column in the select list is dropped: changed is set but
						// nothing is added.
						changed = true;
					} else {
						result.Add ((T)(object)column);
					}
				} else if (item is EvdeFen.Sql.SqlOrderSpec) {
					EvdeFen.Sql.SqlOrderSpec orderSpec;
					orderSpec = Visit((EvdeFen.Sql.SqlOrderSpec)(object)item);
					if ((object)orderSpec != (object)item) {
						// A null result from the spec visit is left out of the list instead of
						// being added.
						if (orderSpec != null) {
							result.Add ((T)(object)orderSpec);
						}
						changed = true;
					} else {
						result.Add (item);
					}
				} else {
					result.Add (item);
				}
			}
		} finally {if (enumerator != null) enumerator.Dispose();}
		if (changed) {
		// When rewriting empties the select list, a constant named COLUMN0 with number value 1
		// keeps one column. Example: SELECT 1, 'a' drops both constants, so only this placeholder
		// remains. A list that was already empty leaves changed false and is returned as is.
		if (_clause == EvdeFen.Sql.SqlModifier.CLAUSE_TYPE.COLUMNS && 0 == result.Size()) {
			EvdeFen.Sql.SqlConstantColumn placeholder;
			placeholder = new EvdeFen.Sql.SqlConstantColumn("COLUMN0", new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NUMBER, "1"));
			result.Add ((T)(object)placeholder);
		}
		return result;
		}
		return items;
	}

	/// <summary>
	/// Rebuilds an aliased general column from its table, name and value expression, and an aliased
	/// constant from its expression. Any other kind is returned with its alias still set.
	/// </summary>
	private static EvdeFen.Sql.SqlColumn RemoveAlias(EvdeFen.Sql.SqlColumn column) {
		EvdeFen.Sql.SqlColumn result = column;
		if (column.HasAlias()) {
		if (column is EvdeFen.Sql.SqlGeneralColumn) {
		EvdeFen.Sql.SqlGeneralColumn general;
		general = (EvdeFen.Sql.SqlGeneralColumn)column;
		result = new EvdeFen.Sql.SqlGeneralColumn(general.GetTable(), general.GetColumnName(), general.GetValueExpr());
		} else if (column is EvdeFen.Sql.SqlConstantColumn) {
		EvdeFen.Sql.SqlConstantColumn constant;
		constant = (EvdeFen.Sql.SqlConstantColumn)column;
		result = new EvdeFen.Sql.SqlConstantColumn((EvdeFen.Sql.SqlValueExpression)constant.GetExpr());
		}
		}
		return result;
	}
}

internal class SqlFunctionResolver : EvdeFen.Sql.IFunctionResolver {
	/// <summary>
	/// Static, so shared by every instance; the static constructor fills it before first use.
	/// </summary>
	private static TypedHashtable<string, EvdeFen.Sql.IFunction> globalFunctions;
	private TypedHashtable<string, EvdeFen.Sql.IFunction> localFunctions;
	private TypedHashtable<string, EvdeFen.Sql.IFunction> registeredFunctions;
	/// <summary>
	/// Lets SetPendingLookup hide the registered table from LookupFunction, and so from Register's
	/// duplicate check.
	/// </summary>
	private bool lookupRegistered = true;

	static SqlFunctionResolver() {
		InitializeBuiltins();
	}

	/// <summary>
	/// Reassigns the shared table from FunctionTableFactory.G(), then adds one entry per
	/// upper-cased name in the ServerSideFunctions setting. SUM, AVG, MIN, MAX, COUNT and
	/// COUNT_DISTINCT get fixed definitions; any other name gets the generic one.
	/// </summary>
	public static void InitializeBuiltins() {
		globalFunctions = FunctionTableFactory.G();
		// When SourceResolvesFunctions is unset it defaults to WithoutPrecedence, and then
		// configured names never overwrite an entry G() already holds; any other value lets them
		// overwrite.
		string setting = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, "WithoutPrecedence");
		bool withoutPrecedence = StringUtil.Equals2("WithoutPrecedence", setting);
		string[] serverSideFunctions = AppConfig.ConfigReader.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.ServerSideFunctions, (string[])null);
		int index = 0;
		while (serverSideFunctions != null && index < serverSideFunctions.Length) {
			string name = serverSideFunctions[index].ToUpper();
			FunctionDefinition function;
			if (name.Equals("SUM")) {
				function = new FunctionDefinition("SUM", 8, 1, 1);
			} else if (name.Equals("AVG")) {
				function = new FunctionDefinition("AVG", -1, 1, 1);
			} else if (name.Equals("MIN")) {
				function = new FunctionDefinition("MIN", -1, 1, 1);
			} else if (name.Equals("MAX")) {
				function = new FunctionDefinition("MAX", -1, 1, 1);
			} else if (name.Equals("COUNT")) {
				function = new FunctionDefinition("COUNT", 11, 0, 1);
			} else if (name.Equals("COUNT_DISTINCT")) {
				function = new FunctionDefinition("COUNT_DISTINCT", 11, 1, 1);
			} else {
				function = new FunctionDefinition(name, -1, 0, 255);
			}
			if (!(withoutPrecedence && globalFunctions.ContainsKey(name))) {
				globalFunctions.Put(name, function);
			}
			index++;
		}
		// CASE, CAST and SCOPE_IDENTITY are added only when absent, so a configured or factory
		// entry under those names stays.
		if (!globalFunctions.ContainsKey("CASE")) {
			globalFunctions.Put("CASE", new CaseFunction());
		}
		if (!globalFunctions.ContainsKey("CAST")) {
			globalFunctions.Put("CAST", new CastFunction());
		}
		if (!globalFunctions.ContainsKey("SCOPE_IDENTITY")) {
			globalFunctions.Put("SCOPE_IDENTITY", new ScopeIdentityFunction());
		}
	}

	/// <summary>
	/// Stores under the upper-cased name in the shared table, replacing any entry with that key. A
	/// null function, or a name for which StringUtil.kn holds, returns without storing.
	/// </summary>
	public static void RegisterGlobal(EvdeFen.Sql.IFunction function) {
		string name = function == null ? null : function.GetName();
		if (StringUtil.kn(name)) {
			return;
		}
		string key;
		key = name.ToUpper();
		if (globalFunctions == null) {
			globalFunctions = new TypedHashtable<string, EvdeFen.Sql.IFunction>();
		}
		globalFunctions.Put(key, function);
	}

	/// <summary>
	/// Same as RegisterGlobal but per instance; LookupFunction checks this table before the global
	/// one, so a local entry shadows a global one of the same name.
	/// </summary>
	public void RegisterLocal(EvdeFen.Sql.IFunction function) {
		string name = function == null ? null : function.GetName();
		if (StringUtil.kn(name)) {
			return;
		}
		string key;
		key = name.ToUpper();
		if (localFunctions == null) {
			localFunctions = new TypedHashtable<string, EvdeFen.Sql.IFunction>();
		}
		localFunctions.Put(key, function);
	}

	public void SetPendingLookup(bool value) {
		lookupRegistered = value;
	}

	/// <summary>
	/// Never returns null: a failed lookup becomes a ProviderException.
	/// </summary>
	public EvdeFen.Sql.IFunction GetRegisteredFunction(string name) {
		EvdeFen.Sql.IFunction function = LookupFunction(name);
		if (function == null) {
			throw new ProviderException("Functions", ExceptionFactory.O("Unknown function: {0}", new object[] {name}));
		}
		return function;
	}

	public EvdeFen.Sql.IFunction ResolveFunction(string name) {
		// Passes a fixed table name and the SourceResolvesFunctions setting, which here defaults
		// to null; a null mode means a plain registered lookup.
		EvdeFen.Sql.IFunction function = ResolveFunctionOrDefault(this, "DummyTableName", name, AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, (string)null));
		return function;
	}

	public void Register(EvdeFen.Sql.IFunction function) {
		string name = function == null ? null : function.GetName();
		if (StringUtil.kn(name)) {
			return;
		}
		string key;
		key = name.ToUpper();
		// Duplicates are checked across local, global and, while lookupRegistered is true,
		// registered tables; with it false an existing registered entry is silently replaced.
		if (LookupFunction(name) != null) {
			throw new ProviderException("Functions", ExceptionFactory.O("The function '{0}' already exists.", new object[] {name}));
		}
		if (registeredFunctions == null) {
			registeredFunctions = new TypedHashtable<string, EvdeFen.Sql.IFunction>();
		}
		registeredFunctions.Put(key, function);
	}

	/// <summary>
	/// Mode Disable returns the built-in classes, deferring other names to the resolver.
	/// FullFunction returns a generic definition without any lookup. Otherwise the resolver's
	/// lookup runs, and UnregisteredFunction turns its failure into a generic definition. Example:
	/// UnregisteredFunction with an unknown name foo yields a definition named FOO.
	/// </summary>
	public static EvdeFen.Sql.IFunction ResolveFunctionOrDefault(EvdeFen.Sql.IFunctionResolver resolver, string tableName, string functionName, string mode) {
		bool supportNoTable = AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportNoTableQuery, false);
		// Both generic branches also require that StringUtil.kn not hold for the table name,
		// unless SupportNoTableQuery is true.
		bool noTable = StringUtil.kn(tableName);
		EvdeFen.Sql.IFunction function;
		if (mode != null && StringHelper.Compare2(mode, "Disable")) {
			function = GetBuiltinFunction(resolver, functionName);
		} else if (mode != null && StringHelper.Compare2(mode, "FullFunction") && (!noTable || supportNoTable)) {
			function = new FunctionDefinition(functionName.ToUpper(), -1, 0, 1000);
		} else {
			try {
				function = resolver.GetRegisteredFunction(functionName);
			} catch (System.Exception ex) {
				if (mode != null && StringHelper.Compare2(mode, "UnregisteredFunction") && (!noTable || supportNoTable)) {
					function = new FunctionDefinition(functionName.ToUpper(), -1, 0, 1000);
				} else {
					// Any other mode rethrows the lookup's exception to the caller.
					throw ex;
				}
			}
		}
		EvdeFen.Sql.IFunction resolved = function;
		return resolved;
	}

	public bool IsServerSideFunction(string tableName, string functionName) {
		try {
			string mode = AppConfig.ConfigReader.GetConfigAsString(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, "");
			EvdeFen.Sql.IFunction function = ResolveFunctionOrDefault(this, tableName, functionName, mode);
			// Any exception, including an unknown function name, yields false; the column rewriter
			// then expands that formula instead of keeping it.
			return function != null && function.IsEvaluatedOnServer();
		} catch (System.Exception) {
			return false;
		}
	}

	private EvdeFen.Sql.IFunction LookupFunction(string name) {
		if (StringUtil.kn(name)) {
			throw new ProviderException("Functions", ExceptionFactory.O("Unknown function: {0}", new object[] {""}));
		}
		string key;
		key = name.ToUpper();
		// Search order is local, then global, then registered; the first table holding the
		// upper-cased key wins.
		if (localFunctions != null && localFunctions.ContainsKey(key)) {
			return localFunctions.Get(key);
		}
		if (globalFunctions != null && globalFunctions.ContainsKey(key)) {
			return globalFunctions.Get(key);
		}
		if (lookupRegistered && registeredFunctions != null && registeredFunctions.ContainsKey(key)) {
			return registeredFunctions.Get(key);
		}
		return null;
	}

	/// <summary>
	/// CAST, CASE, COUNT, SUM, AVG, MIN and MAX get a new instance per call and bypass the tables;
	/// every other name goes to the resolver and may throw.
	/// </summary>
	private static EvdeFen.Sql.IFunction GetBuiltinFunction(EvdeFen.Sql.IFunctionResolver resolver, string name) {
		if (StringHelper.Compare2(name, "CAST")) {
			return new CastFunction();
		}
		if (StringHelper.Compare2(name, "CASE")) {
			return new CaseFunction();
		}
		if (StringHelper.Compare2(name, "COUNT")) {
			return new CountFunction();
		}
		if (StringHelper.Compare2(name, "SUM")) {
			return new SumFunction();
		}
		if (StringHelper.Compare2(name, "AVG")) {
			return new AvgFunction();
		}
		if (StringHelper.Compare2(name, "MIN")) {
			return new MinFunction();
		}
		if (StringHelper.Compare2(name, "MAX")) {
			return new MaxFunction();
		}
		return resolver.GetRegisteredFunction(name);
	}
}

internal class ParameterBinderProxy : IParserHandler {
	private SharePointConnection2 connection;
	private IParserHandler handler;

	/// <summary>
	/// A failure while finding the handler is swallowed and leaves handler null; every method then
	/// returns a neutral value instead of throwing.
	/// </summary>
	public ParameterBinderProxy(SharePointConnection2 connection) {
		this.connection = connection;
		try {
			handler = FindHandler(connection);
		} catch (System.Exception) {
		}
	}

	public void BindParser(EvdeFen.Sql.SqlParser parser) {
		if (handler != null) {
			handler.BindParser(parser);
		}
	}

	public void AddParameters(EvdeFen.Sql.SqlParser parser, ItemList<EvdeFen.Sql.QueryParameter> parameters) {
		if (handler != null) {
			handler.AddParameters(parser, parameters);
		}
	}

	public void Clear() {
		if (handler != null) {
			handler.Clear();
		}
	}

	/// <summary>
	/// Without a handler: an empty code array here, then 0 codes, null errors, null parameters and
	/// a count of 0.
	/// </summary>
	public int[] GetCodes() {
		int[] codes;
		if (handler != null) {
			codes = handler.GetCodes();
		} else {
			codes = new int[0];
		}
		return codes;
	}

	public int GetCodeAt(int index) {
		int code;
		if (handler != null) {
			code = handler.GetCodeAt(index);
		} else {
			code = 0;
		}
		return code;
	}

	public System.Exception GetError(int index) {
		System.Exception error;
		if (handler != null) {
			error = handler.GetError(index);
		} else {
			error = null;
		}
		return error;
	}

	public ItemList<EvdeFen.Sql.QueryParameter> GetParameters(int index) {
		ItemList<EvdeFen.Sql.QueryParameter> parameters;
		if (handler != null) {
			parameters = handler.GetParameters(index);
		} else {
			parameters = null;
		}
		return parameters;
	}

	public int GetCount() {
		int count;
		if (handler != null) {
			count = handler.GetCount();
		} else {
			count = 0;
		}
		return count;
	}

	/// <summary>
	/// Walks the GetNext chain from the connection's data access and returns the first link that
	/// implements IParserHandler, or null at the end of the chain.
	/// </summary>
	private static IParserHandler FindHandler(SharePointConnection2 connection) {
		EvdeFen.Sql.IDataAccess access = connection.GetDataAccess();
		while (access != null) {
			if (access is IParserHandler) {
				IParserHandler found;
				found = (IParserHandler)access;
				return found;
			}
			access = access.GetNext();
		}
		return null;
	}
}

/// <summary>
/// Default dialect: SQLite rebuild options, null from Parse and ReadTerm, and empty text from
/// WriteTerm and Build; virtual so a dialect can override any of them.
/// </summary>
internal class SqlDialectBase : EvdeFen.Sql.IDialect {
	public virtual EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
		EvdeFen.Sql.RebuildOptions options = EvdeFen.Sql.RebuildOptions.SQLite;
		return options;
	}

	public virtual EvdeFen.Sql.SqlStatement Parse(SqlTokenSource source) {
		EvdeFen.Sql.SqlStatement statement = null;
		return statement;
	}

	public virtual string GetCustomCompareOp(SqlTokenSource source) {
		// Returns the first configured operator that the token from source.L() equals, or null
		// when the setting is absent or nothing matches.
		string[] operators = AppConfig.ConfigReader.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.SQLDialectCustomCompareOp);
		if (operators != null) {
			SqlToken token = source.L();
			foreach (string op in operators) {
				if (token.Equals(op)) {
					string match;
					match = op;
					return match;
				}
			}
		}
		return null;
	}

	public virtual EvdeFen.Sql.SqlExpression ReadTerm(SqlTokenSource source) {
		EvdeFen.Sql.SqlExpression term = null;
		return term;
	}

	public virtual string WriteTerm(EvdeFen.Sql.SqlExpression expression) {
		string text = "";
		return text;
	}

	public virtual string Build(EvdeFen.Sql.SqlStatement statement) {
		string text = "";
		return text;
	}
}
}

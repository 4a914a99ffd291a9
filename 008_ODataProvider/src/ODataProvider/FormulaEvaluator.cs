/*
 * Evaluates a tree of SQL expression nodes against one row. Each FormulaEvaluator wraps one node
 * (a formula, plain column, operation, criteria, condition, NOT, list or constant expression) and
 * keeps its child arguments, which must be added through AddArgument before Evaluate is called.
 * Create builds a root for a formula column, and CloneWithValue builds each child by copying the
 * source's connection, statement, resolver name, table name and column resolver. Evaluate calls
 * EvaluateFormula, which reduces each argument to a value through EvaluateArgument and passes the
 * values to the resolved IFunction. Column values come from a BuilderState by name or from an
 * IResultSet by index, and each evaluator caches the index lookups.
 */
using System;
using EvdeFen.Sql;
using EvdeFen.Sql.Metadata;

namespace ODataProvider {
	internal class FormulaEvaluator : IFormula {
		private ConnectionBase connection;
		private SqlStatement statement;
		/// <summary>
		/// The node this evaluator stands for; its runtime type picks the branch taken in
		/// EvaluateArgument.
		/// </summary>
		private object expression;
		private IFunctionResolver functionResolver;
		/// <summary>
		/// Set only when the node is a SqlFormulaColumn; for every other kind of node it stays
		/// null.
		/// </summary>
		private IFunction function;

		private string tableName;
		private EvaluationOptions primaryOptions;
		private EvaluationOptions secondaryOptions;

		private string resolverName;
		/// <summary>
		/// Child values in the order they were built; created on the first AddArgument, so a node
		/// without children keeps null here.
		/// </summary>
		private ValueList<object> arguments;
		private ColumnResolver columnResolver = null;

		/// <summary>
		/// Maps a column object to its result-set index. A -1 for a missing column is stored as
		/// well, so the lookup runs only once per column per evaluator.
		/// </summary>
		private StringDictionary<SqlColumn, int> columnIndexes = new StringDictionary<SqlColumn, int>();

		/// <summary>
		/// Instances are made only through Create and CloneWithValue.
		/// </summary>
		private FormulaEvaluator() {
		}

		public void AddArgument(object value) {
			if (arguments == null) {
				arguments = new ValueList<object>();
			}

			arguments.Add(value);
		}

		/// <summary>
		/// Options and the function resolver are fetched again from the connection, while the other
		/// context comes from the source. A formula value is resolved and checked here, so an
		/// unknown function or a wrong argument count throws while the tree is being built.
		/// </summary>
		public static FormulaEvaluator CloneWithValue(FormulaEvaluator source, object value) {
			FormulaEvaluator evaluator = new FormulaEvaluator();

			evaluator.connection = source.connection;
			evaluator.primaryOptions = source.connection.GetPrimaryOptions();
			evaluator.secondaryOptions = source.connection.GetSecondaryOptions();
			evaluator.functionResolver = source.connection.GetFunctionResolver(source.statement);
			evaluator.statement = source.statement;
			evaluator.expression = value;
			evaluator.resolverName = source.resolverName;

			// When there is no statement, the literal is passed to function resolution as the
			// table name.
			string table = source.statement == null ? "Dummy" : source.statement.GetTableName();
			if (evaluator.expression is SqlFormulaColumn) {
				SqlFormulaColumn column = (SqlFormulaColumn)evaluator.expression;
				evaluator.function = FunctionRegistry.ResolveFunction(evaluator.functionResolver, source.connection.GetFunctionContext(), table, source.statement, column, source.resolverName);
				evaluator.ValidateArguments(column);
			}

			evaluator.tableName = source.tableName;
			evaluator.columnResolver = source.columnResolver;

			return evaluator;
		}

		/// <summary>
		/// Builds the root for a formula column with the table name and column resolver the caller
		/// supplies; resolution and arity checks always run, because the node is always a formula.
		/// </summary>
		public static FormulaEvaluator Create(ConnectionBase connection, SqlStatement statement, SqlFormulaColumn column, string tableName, ColumnResolver columnResolver, string resolverName) {
			FormulaEvaluator evaluator = new FormulaEvaluator();

			evaluator.connection = connection;
			evaluator.primaryOptions = connection.GetPrimaryOptions();
			evaluator.secondaryOptions = connection.GetSecondaryOptions();
			evaluator.functionResolver = connection.GetFunctionResolver(statement);
			evaluator.statement = statement;
			evaluator.expression = column;
			evaluator.resolverName = resolverName;

			string table = statement == null ? "Dummy" : statement.GetTableName();
			evaluator.function = FunctionRegistry.ResolveFunction(evaluator.functionResolver, connection.GetFunctionContext(), table, statement, column, resolverName);

			evaluator.tableName = tableName;
			evaluator.ValidateArguments(column);

			evaluator.columnResolver = columnResolver;

			return evaluator;
		}

		/// <summary>
		/// A maximum of -1 means no upper limit. For example, with a maximum of 2 and three
		/// parse-tree parameters, this throws "at most 2". The count comes from the column's
		/// parameters, not from the arguments added later.
		/// </summary>
		private void ValidateArguments(SqlFormulaColumn column) {
			if (function == null) {
				throw ErrorFactory2.CreateException("sql:function", "Unknown function: {0}", column.GetColumnName());
			} else if (function.GetMaxArgs() != -1 && column.GetParameters().Size() > function.GetMaxArgs()) {
				throw ErrorFactory2.CreateException("sql:function", "Function '{0}' accepts at most {1} arguments", column.GetColumnName(), function.GetMaxArgs());
			} else if (column.GetParameters().Size() < function.GetMinArgs()) {
				throw ErrorFactory2.CreateException("sql:function", "Function '{0}' accepts at least {1} arguments", column.GetColumnName(), function.GetMinArgs());
			}
		}

		public ConnectionBase GetDatabase() {
			return connection;
		}

		public ColumnResolver GetMetadata2() {
			return columnResolver;
		}

		public SqlStatement GetStatement() {
			return this.statement;
		}

		/// <summary>
		/// Returns null for non-formula nodes, so EvaluateFormula does not take the server-side
		/// branch for them.
		/// </summary>
		public SqlFormulaColumn GetFormulaColumn() {
			if (expression is SqlFormulaColumn) {
				return (SqlFormulaColumn)expression;
			} else {
				return null;
			}
		}

		public IFunction GetFunction() {
			return function;
		}

		public object Evaluate(object row) {
			return EvaluateFormula(this, row);
		}

		/// <summary>
		/// Returns -1 for any row that is not an IResultSet. In a join, the column's table alias is
		/// passed so that equal column names from two tables can be told apart. For a
		/// SqlGeneralColumn, the alias takes part only when SourceResolvesAliases is true (the
		/// default is false).
		/// </summary>
		private static int GetColumnIndex(StringDictionary<SqlColumn, int> indexes, object row, SqlStatement statement, SqlColumn column) {
			int index = -1;
			if (row is IResultSet) {
				bool isJoin = statement != null && statement.IsJoinQuery();

				if (!indexes.ContainsKey((object)column)) {
					ColumnResolver resolver = new ColumnResolver(((IResultSet)row).GetMetadata());
					string tableAlias = null;
					if (isJoin) {
						SqlTable table = column.GetTable();
						tableAlias = table == null ? null : table.GetAlias();
					}

					string columnName = column.GetColumnName();
					string alias;
					if (column is SqlGeneralColumn) {
						if (ConfigAccess.Instance.GetConfigAsBoolean(DbOptions.SourceResolvesAliases, false)) {
							alias = column.GetAlias();
						} else {
							alias = null;
						}
					} else {
						alias = column.GetAlias();
					}

					index = resolver.FindColumnIndex(tableAlias, columnName, alias);
					indexes.Put(column, index);
				} else {
					index = indexes.Get(column);
				}
			}

			return index;
		}

		/// <summary>
		/// Returns null for a null row or an unknown row type. A BuilderState is read by a name
		/// built from the alias, and a result set is read by index.
		/// </summary>
		private static object GetColumnValue(StringDictionary<SqlColumn, int> indexes, object row, SqlStatement statement, SqlColumn column, ColumnResolver resolver) {
			if (row == null) {
				return null;
			} else if (row is BuilderState) {
				BuilderState state = (BuilderState)row;
				string name = column.GetAlias();
				string[] parts = name.Split('.');
				if (parts.Length > 0) {
					// Takes the last dotted segment of the alias. For example, with alias
					// "o.Price", table "Orders" and qualified names, the lookup name becomes
					// "orders.price". Without qualified names it becomes "Orders_Price".
					name = GetInternalColumnName(parts[parts.Length - 1], resolver);

					if (column.GetTableName() != null && !column.GetTableName().Equals("")) {
						if (state.UsesQualifiedNames()) {
							name = column.GetTableName() + '.' + name;
						} else {
							name = column.GetTableName() + '_' + name;
						}
					}

					if (state.UsesQualifiedNames()) {
						name = name.ToLower();
					}
				}

				return state.GetValue(name);
			} else if (row is IResultSet) {
				IResultSet resultSet = (IResultSet)row;
				try {
					int index = GetColumnIndex(indexes, resultSet, statement, column);
					return index > -1 ? resultSet.GetValue(index) : null;
				} catch (Exception exception) {
					// Lookup failures are rethrown as CompileException with the formatted message.
					throw new CompileException("", ErrorFormatter.GetMessage(exception), exception);
				}
			} else {
				return null;
			}
		}

		/// <summary>
		/// A null row throws, because a column needs a row to read from. A SqlGeneralColumn is
		/// replaced by the statement's resolved column only if that column is found in the result
		/// set or the row is a BuilderState; otherwise the original column is used.
		/// </summary>
		private static object EvaluateColumn(SqlColumn column, FormulaEvaluator evaluator, object row, ColumnResolver resolver) {
			if (row == null) {
				throw ErrorFactory2.CreateException("Formula", "This function is result dependent and cannot be evaluated statically.");
			}

			SqlStatement statement = evaluator.GetStatement();
			if (statement != null) {
				if (column is SqlGeneralColumn) {
					SqlColumn resolved = statement.GetResolvedColumn(column.GetTableName(), column.GetColumnName());
					if (resolved != null && (GetColumnIndex(evaluator.columnIndexes, row, evaluator.statement, resolved) > -1 || row is BuilderState)) {
						column = resolved;
					}
				}
			}

			return GetColumnValue(evaluator.columnIndexes, row, evaluator.statement, column, resolver);
		}

		private static object EvaluateArgument(object argument, object row, ColumnResolver resolver) {
			// Arguments that are not evaluators are plain values that were computed when the tree
			// was built, and they are returned unchanged.
			if (!(argument is FormulaEvaluator)) {
				return argument;
			}

			FormulaEvaluator evaluator = (FormulaEvaluator)argument;
			object expr = evaluator.expression;
			if (expr is SqlFormulaColumn) {
				return EvaluateFormula(evaluator, row);
			} else if (expr is SqlColumn) {
				return EvaluateColumn((SqlColumn)expr, evaluator, row, resolver);
			} else if (expr is SqlOperationExpression) {
				SqlOperationExpression operation = (SqlOperationExpression)expr;
				SqlExpression left = operation.GetLeft();
				// Column and operator operands are replaced by their current values so the
				// operation can run on literals. Both operands keep string, bool and number
				// types.
				if (left is SqlColumn || left is SqlOperationExpression) {
					object value = EvaluateArgument(evaluator.arguments.Get(0), row, resolver);
					if (value == null) {
						left = new SqlValueExpression(SqlValue.GetNullValueInstance());
					} else if (value is string) {
						left = new SqlValueExpression(SqlValueType.STRING, value.ToString());
					} else if (value is bool) {
						left = new SqlValueExpression(SqlValueType.BOOLEAN, value.ToString());
					} else {
						left = new SqlValueExpression(SqlValueType.NUMBER, value.ToString());
					}
				}

				SqlExpression right = operation.GetRight();
				if (right is SqlColumn || right is SqlOperationExpression) {
					object value = EvaluateArgument(evaluator.arguments.Get(1), row, resolver);
					if (value == null) {
						right = new SqlValueExpression(SqlValue.GetNullValueInstance());
					} else if (value is string) {
						right = new SqlValueExpression(SqlValueType.STRING, value.ToString());
					} else if (value is bool) {
						right = new SqlValueExpression(SqlValueType.BOOLEAN, value.ToString());
					} else {
						right = new SqlValueExpression(SqlValueType.NUMBER, value.ToString());
					}
				}

				// The SqlValue result is turned back into a CLR value: null, a number, a bool, or
				// otherwise a string.
				try {
					SqlValue result = new SqlOperationExpression(operation.GetOperator(), left, right).Evaluate();
					SqlValueType type = result.GetValueType();
					if (type == SqlValueType.NULL) {
						return null;
					} else if (type == SqlValueType.NUMBER) {
						return result.GetValueAsNumber(0);
					} else if (type == SqlValueType.BOOLEAN) {
						return result.GetValueAsBool(false);
					}

					return result.GetValueAsString((string)null);
				} catch (Exception exception) {
					throw new CompileException("", ErrorFormatter.GetMessage(exception), exception);
				}
			} else if (expr is SqlExpression && ((SqlExpression)expr).IsEvaluatable()) {
				try {
					SqlValue result = ((SqlExpression)expr).Evaluate();
					SqlValueType type = result.GetValueType();
					if (type == SqlValueType.NULL) {
						return null;
					} else if (type == SqlValueType.NUMBER) {
						return result.GetValueAsNumber(0);
					} else if (type == SqlValueType.BOOLEAN) {
						return result.GetValueAsBool(false);
					}

					return result.GetValueAsString((string)null);
				} catch (Exception exception) {
					throw new CompileException("", ErrorFormatter.GetMessage(exception), exception);
				}
			} else if (expr is SqlCondition) {
				SqlCondition condition = (SqlCondition)expr;
				object leftValue = EvaluateArgument(evaluator.arguments.Get(0), row, resolver);
				object rightValue = EvaluateArgument(evaluator.arguments.Get(1), row, resolver);
				if (condition.GetLogicOp() == SqlLogicalOperator.And) {
					// Both sides are evaluated first, and a side that is not a bool gives false,
					// so true AND null is false. Logic operators other than AND and OR return
					// false.
					return leftValue is bool && rightValue is bool && (bool)leftValue && (bool)rightValue;
				} else if (condition.GetLogicOp() == SqlLogicalOperator.Or) {
					return leftValue is bool && rightValue is bool && ((bool)leftValue || (bool)rightValue);
				} else {
					return false;
				}
			} else if (expr is SqlCriteria) {
				SqlCriteria criteria = (SqlCriteria)expr;
				object leftValue = EvaluateArgument(evaluator.arguments.Get(0), row, resolver);
				object rightValue = EvaluateArgument(evaluator.arguments.Get(1), row, resolver);
				ComparisonType comparison = criteria.GetOperator();

				// For these comparisons, a null side makes the result null (unknown) instead of
				// false. Other operators go on to the comparer, and a comparer exception gives
				// false.
				if (leftValue == null || rightValue == null) {
					switch (comparison) {
						case ComparisonType.EQUAL:
						case ComparisonType.BIGGER_EQUAL:
						case ComparisonType.BIGGER:
						case ComparisonType.SMALLER_EQUAL:
						case ComparisonType.SMALLER:
						case ComparisonType.NOT_EQUAL: {
							return null;
						}
					}
				}

				try {
					return comparer.Compare(leftValue, rightValue, criteria.GetOperator());
				} catch (Exception) {
					return false;
				}
			} else if (expr is SqlConditionNot) {
				// NOT is computed as value == false, so true gives false and false gives true;
				// null stays null.
				object value = EvaluateArgument(evaluator.arguments.Get(0), row, resolver);
				if (value == null) {
					return null;
				}

				try {
					return comparer.Compare(false, value, ComparisonType.EQUAL);
				} catch (Exception) {
					return false;
				}
			} else if (expr is SqlExpressionList) {
				object[] values;
				SqlExpressionList list = (SqlExpressionList)expr;
				SqlExpression[] items = list.GetExprList();
				values = new object[items.Length];
				for (int index = 0; index < items.Length; index++) {
					values[index] = EvaluateArgument(evaluator.arguments.Get(index), row, resolver);
				}
				return values;
			}

			// Node types that match no branch evaluate to null.
			return null;
		}

		/// <summary>
		/// Returns null when there is no function resolver or no function. A ClientSideFunction
		/// receives the evaluator and the row before the argument values; for example, f(a, b) gets
		/// [evaluator, row, a, b]. A server-side function's result is read from the row as a
		/// column, and its arguments are not evaluated.
		/// </summary>
		private static object EvaluateFormula(FormulaEvaluator evaluator, object row) {
			if (evaluator == null || evaluator.functionResolver == null) {
				return null;
			} else {
				ValueList<object> values = new ValueList<object>();

				IFunction target = evaluator.GetFunction();
				if (target == null) {
					return null;
				} else {
					if (target is ClientSideFunction) {
						values.Add(evaluator);
						values.Add(row);
					}

					ColumnResolver resolver = evaluator.GetMetadata2();

					SqlFormulaColumn column = evaluator.GetFormulaColumn();
					if (column != null && evaluator.GetFunction() != null && evaluator.GetFunction().IsServerSideFunction()) {
						return EvaluateColumn(column, evaluator, row, resolver);
					} else {
						if (evaluator.arguments != null) {
							for (int index = 0; index < evaluator.arguments.Size(); index++) {
								object argument = evaluator.arguments.Get(index);
								object value = EvaluateArgument(argument, row, resolver);
								values.Add(value);
							}
						}

						object[] parameters = values.ToArray(typeof(object));
						return target.Evaluate(parameters);
					}
				}
			}
		}

		/// <summary>
		/// Maps a name only when UseInternalName is on and a resolver exists. An empty or missing
		/// internal name, or a failed lookup, falls back to the name that was passed in.
		/// </summary>
		private static string GetInternalColumnName(string name, ColumnResolver resolver) {
			string result = name;
			if (ConfigAccess.Instance.GetConfigAsBoolean(DbOptions.UseInternalName) && resolver != null) {
				try {
					if (resolver.HasColumn(null, name)) {
						result = resolver.GetColumnProperty(name, "internalcolumnname");
					}

					if (result == null || result.Length <= 0) {
						result = name;
					}
				} catch (Exception) {
				}
			}

			return result;
		}

		/// <summary>
		/// A single comparer shared by all instances for criteria and NOT evaluation.
		/// </summary>
		private static ComparisonHelper comparer = new ComparisonHelper();
	}
}

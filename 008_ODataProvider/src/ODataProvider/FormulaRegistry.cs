/*
 * Builds evaluator trees for the formula, operation and constant columns of a parsed statement and
 * stores them by upper-cased alias for case-insensitive lookup. BuildFormulas clears both maps and
 * then walks the select columns. A formula column, or an operation column wrapped as an EXPR
 * formula, gets a root from FormulaEvaluator.Create, and CreateFormulaEvaluator clones that root
 * and builds its children recursively through BuildArgument. Constant columns are evaluated once,
 * and subquery columns are walked recursively into the same maps. Nested formulas are registered
 * under their own aliases as well.
 */
using System;
using EvdeFen.Sql;
using EvdeFen.Sql.Metadata;

namespace ODataProvider {
	internal class FormulaRegistry : IFormulaLookup {
		private ConnectionBase connection;
		private string resolverName;

		/// <summary>
		/// Keys are upper-cased aliases; FindFormula and FindConstant upper-case the name they are
		/// given so that it matches.
		/// </summary>
		private StringDictionary<string, IFormula> formulas = new StringDictionary<string, IFormula>();
		private StringDictionary<string, SqlValue> constants = new StringDictionary<string, SqlValue>();

		public FormulaRegistry(ConnectionBase connection) {
			this.connection = connection;
			// Null means the resolver name is taken from the connection option at build time.
			this.resolverName = null;
		}

		/// <summary>
		/// Returns null for a name that is not registered.
		/// </summary>
		public IFormula FindFormula(string name) {
			string key = name.ToUpper();
			if (formulas.ContainsKey((object)key)) {
				return formulas.Get(key);
			} else {
				return null;
			}
		}

		public SqlValue FindConstant(string name) {
			string key = name.ToUpper();
			if (constants.ContainsKey((object)key)) {
				return constants.Get(key);
			} else {
				return null;
			}
		}

		public void SetResolverName(string name) {
			this.resolverName = name;
		}

		public void BuildFromParser(SqlParser parser, StringDictionary<string, ColumnResolver> resolvers) {
			this.BuildFormulas(parser.GetStatement(), resolvers);
		}

		/// <summary>
		/// A null resolver map is replaced by an empty one, so each column gets a null resolver.
		/// Clearing first makes each build replace the previous one.
		/// </summary>
		public void BuildFormulas(SqlStatement statement, StringDictionary<string, ColumnResolver> resolvers) {
			if (resolvers == null) {
				resolvers = new StringDictionary<string, ColumnResolver>();
			}

			formulas.Clear();
			constants.Clear();

			CollectFormulas(statement, resolvers);
		}

		/// <summary>
		/// Only select statements and cache statements with an inner statement provide columns; any
		/// other statement registers nothing.
		/// </summary>
		private void CollectFormulas(SqlStatement statement, StringDictionary<string, ColumnResolver> resolvers) {
			SqlCollection<SqlColumn> columns = null;
			SqlTable table = null;

			if (statement is SqlSelectStatement) {
				columns = statement.GetColumns();
				table = statement.GetTable();
			} else if (statement is SqlCacheStatement && ((SqlCacheStatement)statement).GetCacheStatement() != null) {
				columns = ((SqlCacheStatement)statement).GetCacheStatement().GetColumns();
				table = ((SqlCacheStatement)statement).GetCacheStatement().GetTable();
			}

			if (columns != null) {
				string tableName = "";
				if (table != null) {
					tableName = table.GetValidName();
				}

				for (int index = 0; index < columns.Size(); index++) {
					SqlColumn column = columns.Get(index);
					ColumnResolver resolver = null;
					if (column is SqlFormulaColumn || column is SqlOperationColumn) {
						if (!StringHelper.IsNullOrEmpty(tableName)) {
							// Resolvers are looked up by the lower-cased table name; with no
							// table, the resolver stays null.
							string key = tableName.ToLower();
							if (resolvers.ContainsKey((object)key)) {
								resolver = resolvers.Get(key);
							} else {
								resolver = null;
							}
						}

						string name;
						// A name set through SetResolverName takes precedence. Without a
						// connection, the stored name (possibly null) is used. Otherwise the
						// connection option is used, with an empty default.
						if (this.resolverName != null || this.connection == null) {
							name = this.resolverName;
						} else {
							name = this.connection.GetDbOptionStringOr(DbOptions.SourceResolvesFunctions, "");
						}

						if (column is SqlFormulaColumn) {
							SqlFormulaColumn formula = (SqlFormulaColumn)(object)column;
							// The root from Create is not stored. CreateFormulaEvaluator registers
							// a clone of it under the alias and builds the arguments on that
							// clone.
							CreateFormulaEvaluator(FormulaEvaluator.Create(this.connection, statement, formula, tableName, resolver, name), formula, formulas);
						} else if (column is SqlOperationColumn) {
							SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
							parameters.Add(column.GetExpr());

							string alias = null;
							if (column.HasAlias()) {
								alias = column.GetAlias();
							}

							SqlFormulaColumn formula;
							// Operation columns are wrapped as an EXPR function with the whole
							// expression as its single parameter. It is cloned and registered like
							// a formula, so nested parts are built as arguments.
							if (!StringHelper.IsNullOrEmpty(alias)) {
								formula = new SqlFormulaColumn("EXPR", alias, parameters);
							} else {
								formula = new SqlFormulaColumn("EXPR", parameters);
							}

							CreateFormulaEvaluator(FormulaEvaluator.Create(this.connection, statement, formula, tableName, resolver, name), formula, formulas);
						} else {
							throw ErrorFactory2.CreateException("Invalid column name '{0}'.", column.GetColumnName());
						}
					} else if (column is SqlConstantColumn) {
						// Constants are evaluated once, at build time.
						constants.Put(column.GetAlias().ToUpper(), column.Evaluate());
					} else if (column is SqlSubQueryColumn) {
						SqlSubQueryExpression subQuery = (SqlSubQueryExpression)(object)((SqlSubQueryColumn)(object)column).GetExpr();
						if (subQuery != null) {
							// Subquery formulas go into the same maps, so an inner alias replaces
							// an outer one with the same upper-cased name.
							CollectFormulas(subQuery.GetQuery(), resolvers);
						}
					}
				}
			}
		}

		/// <summary>
		/// DISTINCT gives null and is neither registered nor built. The evaluator is registered
		/// before its arguments are built, so nested formulas are registered after their parent and
		/// a repeated alias overwrites the earlier entry. Arguments are added in parameter order,
		/// which is the order EvaluateArgument reads them by index.
		/// </summary>
		public static FormulaEvaluator CreateFormulaEvaluator(FormulaEvaluator parent, SqlFormulaColumn column, StringDictionary<string, IFormula> registry) {
			if (StringHelper.EqualsIgnoreCase(column.GetColumnName(), "DISTINCT")) {
				return null;
			}

			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, column);
			if (registry != null) {
				registry.Put(column.GetAlias().ToUpper(), evaluator);
			}

			int count = column.GetParameters().Size();
			for (int index = 0; index < count; index++) {
				SqlExpression parameter = column.GetParameters().Get(index);
				object argument = BuildArgument(evaluator, parameter, registry);
				evaluator.AddArgument(argument);
			}

			return evaluator;
		}

		/// <summary>
		/// The order of the checks sets the precedence between node kinds. An evaluatable
		/// expression becomes a plain CLR value instead of an evaluator, and EvaluateArgument
		/// returns such values unchanged. A node of unknown type becomes a null argument.
		/// </summary>
		private static object BuildArgument(FormulaEvaluator parent, object expression, StringDictionary<string, IFormula> registry) {
			if (expression is SqlFormulaColumn) {
				return CreateFormulaEvaluator(parent, (SqlFormulaColumn)expression, registry);
			} else if (expression is SqlColumn) {
				return BuildColumn(parent, (SqlColumn)expression);
			} else if (expression is SqlOperationExpression) {
				return BuildOperation(parent, (SqlOperationExpression)expression, registry);
			} else if (expression is SqlCriteria) {
				return BuildCriteria(parent, (SqlCriteria)expression, registry);
			} else if (expression is SqlExpression && ((SqlExpression)expression).IsEvaluatable()) {
				return EvaluateConstant((SqlExpression)expression);
			} else if (expression is SqlCondition) {
				return BuildCondition(parent, (SqlCondition)expression, registry);
			} else if (expression is SqlConditionNot) {
				return BuildConditionNot(parent, (SqlConditionNot)expression, registry);
			} else if (expression is SqlExpressionList) {
				return BuildExpressionList(parent, (SqlExpressionList)expression, registry);
			} else {
				return null;
			}
		}

		private static FormulaEvaluator BuildCriteria(FormulaEvaluator parent, SqlCriteria criteria, StringDictionary<string, IFormula> registry) {
			// The left side is built as argument 0 and the right side as argument 1, matching the
			// positions EvaluateArgument reads.
			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, criteria);
			SqlExpression left = criteria.GetLeft();
			evaluator.AddArgument(BuildArgument(evaluator, left, registry));
			SqlExpression right = criteria.GetRight();
			evaluator.AddArgument(BuildArgument(evaluator, right, registry));
			return evaluator;
		}

		private static FormulaEvaluator BuildCondition(FormulaEvaluator parent, SqlCondition condition, StringDictionary<string, IFormula> registry) {
			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, condition);
			SqlExpression left = condition.GetLeft();
			evaluator.AddArgument(BuildArgument(evaluator, left, registry));
			SqlExpression right = condition.GetRight();
			evaluator.AddArgument(BuildArgument(evaluator, right, registry));
			return evaluator;
		}

		private static FormulaEvaluator BuildConditionNot(FormulaEvaluator parent, SqlConditionNot condition, StringDictionary<string, IFormula> registry) {
			// The single inner condition becomes argument 0.
			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, condition);
			SqlExpression inner = condition.GetCondition();
			evaluator.AddArgument(BuildArgument(evaluator, inner, registry));
			return evaluator;
		}

		private static FormulaEvaluator BuildOperation(FormulaEvaluator parent, SqlOperationExpression operation, StringDictionary<string, IFormula> registry) {
			// The children are cloned from the parent, which has the same connection, statement
			// and resolver fields as the new evaluator, so they share the same context.
			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, operation);
			SqlExpression left = operation.GetLeft();
			evaluator.AddArgument(BuildArgument(parent, left, registry));
			SqlExpression right = operation.GetRight();
			evaluator.AddArgument(BuildArgument(parent, right, registry));
			return evaluator;
		}

		private static FormulaEvaluator BuildExpressionList(FormulaEvaluator parent, SqlExpressionList list, StringDictionary<string, IFormula> registry) {
			// Each list item becomes one argument at the same position.
			FormulaEvaluator evaluator = FormulaEvaluator.CloneWithValue(parent, list);
			SqlExpression[] items = list.GetExprList();
			for (int index = 0; index < items.Length; index++) {
				evaluator.AddArgument(BuildArgument(parent, items[index], registry));
			}

			return evaluator;
		}

		/// <summary>
		/// A leaf whose value is read from the row when the tree is evaluated.
		/// </summary>
		private static FormulaEvaluator BuildColumn(FormulaEvaluator parent, SqlColumn column) {
			return FormulaEvaluator.CloneWithValue(parent, column);
		}

		/// <summary>
		/// Converts the SqlValue into null, a number, a bool, or a string. Errors are rethrown as
		/// Exception with the formatted message.
		/// </summary>
		private static object EvaluateConstant(SqlExpression expression) {
			try {
				SqlValue value = expression.Evaluate();
				SqlValueType type = value.GetValueType();
				if (type == SqlValueType.NULL) {
					return null;
				} else if (type == SqlValueType.NUMBER) {
					return value.GetValueAsNumber(0);
				} else if (type == SqlValueType.BOOLEAN) {
					return value.GetValueAsBool(false);
				} else {
					return value.GetValueAsString((string)null);
				}
			} catch (Exception exception) {
				throw new Exception(ErrorFormatter.GetMessage(exception), exception);
			}
		}
	}
}

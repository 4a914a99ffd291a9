using System;
using System.Collections.Generic;
using System.Globalization;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A formula of a statement's select list evaluated on a row: a node of the expression (a
	/// function call, a column, a comparison, a condition, an operation or a list) with its
	/// arguments, which are nodes too or constant values. Create makes the root that carries the
	/// connection and statement; CloneWithValue makes a node of it for a part of the expression.
	/// </summary>
	internal sealed class FormulaEvaluator : IFormula
	{
		private ConnectionBase connection;
		private SqlStatement statement;
		private string tableName;
		private ColumnResolver resolver;
		private string sourceResolvesFunctions;
		private object value;
		private readonly List<object> arguments = new List<object>();
		private IFunction function;

		private FormulaEvaluator()
		{
		}

		public static FormulaEvaluator Create(ConnectionBase connection, SqlStatement statement, object value, string tableName, ColumnResolver resolver, string sourceResolvesFunctions)
		{
			FormulaEvaluator root = new FormulaEvaluator();
			root.connection = connection;
			root.statement = statement;
			root.value = value;
			root.tableName = tableName;
			root.resolver = resolver;
			root.sourceResolvesFunctions = sourceResolvesFunctions;
			return root;
		}

		public static FormulaEvaluator CloneWithValue(FormulaEvaluator parent, object value)
		{
			return Create(parent.connection, parent.statement, value, parent.tableName, parent.resolver, parent.sourceResolvesFunctions);
		}

		public void AddArgument(object argument)
		{
			arguments.Add(argument);
		}

		/// <summary>The function of a function call node, as the connection resolves it.</summary>
		public IFunction GetFunction()
		{
			SqlFormulaColumn formula = value as SqlFormulaColumn;
			if (function == null && formula != null && connection != null)
			{
				IFunctionResolver functions = connection.GetFunctionResolver(statement);
				if (functions != null) function = functions.ResolveFunction(formula);
			}
			return function;
		}

		/// <summary>The value of the node on the row (a BuilderState, or a map of values by column name).</summary>
		public object Evaluate(object data)
		{
			object[] values = new object[arguments.Count];
			for (int i = 0; i < values.Length; i++)
			{
				FormulaEvaluator node = arguments[i] as FormulaEvaluator;
				values[i] = node == null ? arguments[i] : node.Evaluate(data);
			}
			if (value is SqlFormulaColumn)
			{
				IFunction f = GetFunction();
				if (f == null) throw ErrorFactory2.e("FormulaEvaluation", "The function {0} is not known.", ((SqlFormulaColumn)value).GetColumnName());
				return f.Evaluate(values);
			}
			if (value is SqlColumn) return ColumnValue(data, ((SqlColumn)value).GetColumnName());
			if (value is SqlCriteria) return Compare(((SqlCriteria)value).GetOperator(), values[0], values[1]);
			if (value is SqlCondition)
			{
				bool left = Truth(values[0]), right = Truth(values[1]);
				return ((SqlCondition)value).GetLogicOp() == SqlLogicalOperator.Or ? left || right : left && right;
			}
			if (value is SqlConditionNot) return !Truth(values[0]);
			if (value is SqlOperationExpression) return Operate(((SqlOperationExpression)value).GetOperator(), values[0], values[1]);
			if (value is SqlExpressionList) return values;
			return value;
		}

		private static object ColumnValue(object data, string column)
		{
			BuilderState row = data as BuilderState;
			if (row != null) return row.Dk(column);
			IDictionary<string, object> map = data as IDictionary<string, object>;
			object found;
			return map != null && map.TryGetValue(column, out found) ? found : null;
		}

		private static bool Truth(object value)
		{
			return value is bool ? (bool)value : value != null && StringHelper.sh(value.ToString(), false);
		}

		private static int CompareValues(object left, object right)
		{
			decimal a, b;
			if (decimal.TryParse(Convert.ToString(left, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out a)
				&& decimal.TryParse(Convert.ToString(right, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out b))
			{
				return a.CompareTo(b);
			}
			return string.Compare(Convert.ToString(left, CultureInfo.InvariantCulture), Convert.ToString(right, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
		}

		private static object Compare(ComparisonType op, object left, object right)
		{
			switch (op)
			{
				case ComparisonType.IS: return left == null;
				case ComparisonType.IS_NOT: return left != null;
			}
			if (left == null || right == null) return false;
			switch (op)
			{
				case ComparisonType.EQUAL: return CompareValues(left, right) == 0;
				case ComparisonType.NOT_EQUAL: return CompareValues(left, right) != 0;
				case ComparisonType.BIGGER: return CompareValues(left, right) > 0;
				case ComparisonType.BIGGER_EQUAL: return CompareValues(left, right) >= 0;
				case ComparisonType.SMALLER: return CompareValues(left, right) < 0;
				case ComparisonType.SMALLER_EQUAL: return CompareValues(left, right) <= 0;
				case ComparisonType.LIKE: return PatternMatcher.G(left.ToString(), StringHelper.GA(right.ToString()));
				case ComparisonType.IN:
				case ComparisonType.NOT_IN:
					bool found = false;
					foreach (object item in right as object[] ?? new object[] { right }) if (item != null && CompareValues(left, item) == 0) found = true;
					return op == ComparisonType.IN ? found : !found;
				case ComparisonType.CONTAINS: return left.ToString().IndexOf(right.ToString(), StringComparison.OrdinalIgnoreCase) >= 0;
			}
			throw ErrorFactory2.e("FormulaEvaluation", "The comparison {0} cannot be evaluated.", op);
		}

		private static object Operate(SqlOperationType op, object left, object right)
		{
			if (left == null || right == null) return null;
			if (op == SqlOperationType.CONCAT) return Convert.ToString(left, CultureInfo.InvariantCulture) + Convert.ToString(right, CultureInfo.InvariantCulture);
			decimal a = Convert.ToDecimal(left, CultureInfo.InvariantCulture), b = Convert.ToDecimal(right, CultureInfo.InvariantCulture);
			switch (op)
			{
				case SqlOperationType.PLUS: return a + b;
				case SqlOperationType.MINUS: return a - b;
				case SqlOperationType.MULTIPLY: return a * b;
				case SqlOperationType.DIVIDE: return a / b;
				default: return a % b;
			}
		}
	}
}

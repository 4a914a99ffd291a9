using System;
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>The states of the query translator (ODataQueryTranslator) that its file uses without declaring.</summary>
	internal partial class ODataQueryTranslator {
		/// <summary>What a COUNT in the select list asks for: nothing, the count alone, or the count beside the rows.</summary>
		internal enum CountMode { calcNone, calcRows, calcSelevAndRows }

		/// <summary>What became of one criteria: turned into a filter (eval), taken otherwise (handled), or left for the engine (skipsql).</summary>
		internal enum CriteriaOutcome { eval, handled, skipsql }
	}

	/// <summary>
	/// One side of a comparison as the translator reads it: its kind (D), its text (C: a column's service
	/// name or a literal's value, null for NULL), its column (T) and, for an IN list, its values (l).
	/// </summary>
	internal class ComparisonOperand {
		public QueryHelpers.OperandKind D;
		public string C;
		public ColumnInfo T;
		public SimpleList<string> l;
	}

	internal static partial class QueryHelpers {
		/// <summary>The kinds of a comparison's side.</summary>
		internal enum OperandKind { MARK_FIELD, KEYWORD_TABLE, FORMULA, STRING_CONSTANT, NUMERIC_CONSTANT, DATE_CONSTANT, DATETIME_CONSTANT, TIME_CONSTANT }

		/// <summary>Fills an operand from a literal or a bound parameter: its kind by the value's type and its text (null for NULL).</summary>
		public static ComparisonOperand OperandFromValue(SqlValueExpression expression, ComparisonOperand operand) {
			SqlValue value = expression.GetValue();
			operand.D = Kind(value);
			operand.C = value.IsNull() ? null : value.GetValueAsString();
			return operand;
		}

		/// <summary>Fills an operand from an IN list: the values' texts, the kind of the first.</summary>
		public static ComparisonOperand OperandFromList(SqlExpressionList list, ComparisonOperand operand) {
			operand.l = new SimpleList<string>();
			operand.D = OperandKind.STRING_CONSTANT;
			operand.C = "";
			bool first = true;
			foreach (SqlExpression item in list.GetExprList()) {
				SqlValue value = item.Evaluate();
				if (first) {
					operand.D = Kind(value);
					first = false;
				}
				operand.l.Add(value.IsNull() ? null : value.GetValueAsString());
			}
			return operand;
		}

		private static OperandKind Kind(SqlValue value) {
			switch (value.GetValueType()) {
				case SqlValueType.NUMBER:
					return OperandKind.NUMERIC_CONSTANT;
				case SqlValueType.DATETIME:
					if (value.GetDataType() == ColumnInfo.DATA_TYPE_DATE) return OperandKind.DATE_CONSTANT;
					if (value.GetDataType() == ColumnInfo.DATA_TYPE_TIME) return OperandKind.TIME_CONSTANT;
					return OperandKind.DATETIME_CONSTANT;
				default:
					return OperandKind.STRING_CONSTANT;
			}
		}
	}

	/// <summary>A cursor: MoveNext, then Current.</summary>
	internal interface ICursor<T> : IDisposable {
		bool MoveNext();
		T Current { get; }
	}

	/// <summary>A cursor over a map's keys: MoveNext moves on, Key gives the key.</summary>
	internal sealed class KeyCursor {
		private readonly IEnumerator keys;

		public KeyCursor(ICollection keys) {
			this.keys = new ArrayList(keys).GetEnumerator();
		}
		public bool MoveNext() { return keys.MoveNext(); }
		public object Key() { return keys.Current; }
	}

	/// <summary>A column listing asked whether it holds a column (H).</summary>
	internal interface IColumnListing<T> {
		bool H(string name);
	}

	/// <summary>Coded errors of the OData layer, from a format and its arguments.</summary>
	internal static class ODataErrors {
		public static OperationException V(string code, string message, object[] arguments) {
			return OperationErrors.Create(code, message, arguments);
		}
	}

	/// <summary>Defaults of the OData layer: the aggregate functions a $apply takes.</summary>
	internal static class ODataDefaults {
		public static string[] dcu = new string[] { "countdistinct", "average", "sum", "min", "max", "$count" };

		/// <summary>
		/// Whether $apply groupby (AppliesGroupBy), aggregate (AppliesAggregate) and search (AppliesSearch) are sent to the service: as the
		/// ApplyTransformations setting says (All, Off, or a list naming aggregate), else as the
		/// metadata of the service (or of its HTTPTestFile) announced.
		/// </summary>
		public static bool AppliesGroupBy(IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			return !AL.IsNullOrEmpty(setting) ? Transformations(setting) : ODataMetadataParser.SupportsGroupBy(Source(connection, url));
		}
		public static bool AppliesAggregate(IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			return !AL.IsNullOrEmpty(setting) ? Transformations(setting) : ODataMetadataParser.SupportsAggregate(Source(connection, url));
		}
		public static bool AppliesSearch(IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			return !AL.IsNullOrEmpty(setting) ? Transformations(setting) : ODataMetadataParser.SupportsSearch(Source(connection, url));
		}

		/// <summary>The aggregate functions sent to the service: the AggregationFormulas setting, else the defaults.</summary>
		public static string[] Y(IDataConnection connection) {
			string formulas = connection.GetConnectionProperty("AggregationFormulas");
			return AL.IsNullOrEmpty(formulas) ? dcu : AL.SplitCommaList(formulas, true);
		}

		private static string Source(IDataConnection connection, string url) {
			string file = connection.GetConnectionProperty("HTTPTestFile");
			return AL.IsNullOrEmpty(file) ? url : file;
		}

		private static bool Transformations(string value) {
			if (AL.EqualsIgnoreCase(value, "All")) return true;
			if (AL.EqualsIgnoreCase(value, "Off")) return false;
			return value.ToLower().Contains("aggregate");
		}
	}
}

using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>What one side of a pushed-down comparison is: unset until a column, a value of a type, NULL or a list is given.</summary>
	internal enum OperandFlag {
		Unset,
		Column,
		String,
		Number,
		DateTime,
		Boolean,
		Null,
		List
	}

	/// <summary>
	/// One side of a comparison that the query builder may push down to the service: fM sets its
	/// kind (ai gives it), fJ the column it names (F), fG its text (i), fo the values of an IN list.
	/// </summary>
	internal class FilterBuilder {
		private OperandFlag kind = OperandFlag.Unset;
		protected internal EvdeFen.Sql.ColumnInfo F;
		protected internal string i;
		protected internal ExpressionList<string> values;

		public void fM(OperandFlag flag) { kind = flag; }
		public OperandFlag ai() { return kind; }
		public void fJ(EvdeFen.Sql.ColumnInfo column) { F = column; }
		public void fG(string text) { i = text; }
		public void fo(ExpressionList<string> list) { values = list; }
	}

	/// <summary>The operand the query builder (SheetsQueryBuilder) fills for each side of a condition.</summary>
	internal class ComparisonOperand : FilterBuilder {
	}

	/// <summary>Log and message text: A fills a composite format with its arguments, numbers and dates in the invariant culture.</summary>
	internal static class StringFormatter {
		public static string Format(string format, object[] args) {
			return string.Format(CultureInfo.InvariantCulture, format, args);
		}
	}
}

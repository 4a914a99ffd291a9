using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	internal partial class QueryHelper {
		/// <summary>What one side of a criterion turned out to be.</summary>
		internal enum OperandKind { NONE, COLUMN, STRING, DATETIME, FLOAT, BOOLEAN, NULL, ARRAY }

		/// <summary>
		/// The kind a ColumnSchema holds; the same values as OperandKind, EntireResult being NONE.
		/// </summary>
		internal enum FetchMode { EntireResult, Column, String, DateTime, Float, Boolean, Null, Array }
	}

	/// <summary>
	/// Fills one side of a criterion as the query helper reads it: its kind (AF, read by XA), the
	/// column (Au), its name or value text (AG) and a list of values (Ak). ColumnSchema holds them.
	/// </summary>
	internal abstract class ColumnCriteriaBuilder {
		private ColumnSchema Schema { get { return (ColumnSchema)this; } }

		public void AF(QueryHelper.OperandKind kind) { Schema.SetKind((QueryHelper.FetchMode)kind); }
		public QueryHelper.OperandKind XA() { return (QueryHelper.OperandKind)Schema.GetKind(); }
		public void Au(ColumnInfo column) { Schema.SetColumnDetails(column); }
		public void AG(string text) { Schema.SetColumnName(text); }
		public void Ak(SimpleList<string> values) { Schema.SetAllowedValues(values); }
	}
}

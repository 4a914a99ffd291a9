using System;
using System.Globalization;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>Rows kept in memory as a result: each column's value read by its name from the row.</summary>
	internal sealed class RowsResultSet : IResultSet
	{
		private readonly ColumnInfo[] columns;
		private readonly BuilderState[] rows;
		private int position = -1;

		public RowsResultSet(ColumnInfo[] columns, BuilderState[] rows)
		{
			this.columns = columns ?? new ColumnInfo[0];
			this.rows = rows ?? new BuilderState[0];
		}

		public bool Previous() { if (position <= 0) { position = -1; return false; } position--; return true; }
		public bool Next() { if (position + 1 >= rows.Length) { position = rows.Length; return false; } position++; return true; }
		public bool Absolute(int row) { if (row < 0 || row >= rows.Length) return false; position = row; return true; }
		public void Close() { position = rows.Length; }
		public ColumnInfo[] GetMetadata() { return columns; }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return -1; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }

		public object GetValue(int colIndex)
		{
			if (colIndex < 0 || colIndex >= columns.Length) throw new IndexOutOfRangeException();
			if (position < 0 || position >= rows.Length) throw new InvalidOperationException("There is no row to read.");
			return rows[position].Dk(columns[colIndex].GetColumnName());
		}

		/// <summary>The value as the data type: numbers, booleans and dates parsed from the text (invariant), else the text.</summary>
		public object GetValue(int colIndex, int dataType)
		{
			string text = (string)GetValue(colIndex);
			if (text == null) return null;
			switch (dataType)
			{
				case ColumnInfo.DATA_TYPE_BOOLEAN: return StringHelper.sh(text, false);
				case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT: return int.Parse(text, CultureInfo.InvariantCulture);
				case ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, CultureInfo.InvariantCulture);
				case ColumnInfo.DATA_TYPE_DOUBLE: case ColumnInfo.DATA_TYPE_FLOAT: return double.Parse(text, CultureInfo.InvariantCulture);
				case ColumnInfo.DATA_TYPE_DECIMAL: return decimal.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
				case ColumnInfo.DATA_TYPE_DATE: case ColumnInfo.DATA_TYPE_TIMESTAMP: return DateTime.Parse(text, CultureInfo.InvariantCulture);
				default: return text;
			}
		}
	}
}

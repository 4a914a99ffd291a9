/*
 * Serves rows already held in memory as a cursor result that moves both ways. The constructor
 * fixes the columns and rows, the navigation methods move one position index, and GetValue reads
 * the current row's text by the column's name and converts it to the requested data type. GetValue
 * only works after a successful Next or Absolute.
 */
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
		/// <summary>
		/// -1 is before the first row and rows.Length is past the last; only positions 0 to
		/// Length-1 can be read.
		/// </summary>
		private int position = -1;

		public RowsResultSet(ColumnInfo[] columns, BuilderState[] rows)
		{
			// Null inputs become empty arrays, so the column count is 0 and Next returns false at
			// once.
			this.columns = columns ?? new ColumnInfo[0];
			this.rows = rows ?? new BuilderState[0];
		}

		public bool Previous() { if (position <= 0) { position = -1; return false; } position--; return true; }
		/// <summary>
		/// Past the last row the position stays at rows.Length, so a later Previous returns to the
		/// last row.
		/// </summary>
		public bool Next() { if (position + 1 >= rows.Length) { position = rows.Length; return false; } position++; return true; }
		/// <summary>
		/// An index out of range returns false and leaves the position unchanged.
		/// </summary>
		public bool Absolute(int row) { if (row < 0 || row >= rows.Length) return false; position = row; return true; }
		public void Close() { position = rows.Length; }
		public ColumnInfo[] GetMetadata() { return columns; }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return -1; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }

		/// <summary>
		/// These exact formats are tried first; any other text falls back to the general
		/// invariant-culture parse.
		/// </summary>
		private static readonly string[] dateFormats = { "yyyy-MM-dd HH:mm:ss", "yyyyMMdd HH:mm:ss", "yyyy-MM-ddTHH:mm:ssZ", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd" };

		/// <summary>The value of the column as its data type.</summary>
		public object GetValue(int colIndex)
		{
			if (colIndex < 0 || colIndex >= columns.Length) throw new IndexOutOfRangeException();
			return GetValue(colIndex, columns[colIndex].GetDataType());
		}

		/// <summary>The value as the data type: numbers, booleans and dates read from the text (invariant); a text that does not read as the type stays text.</summary>
		public object GetValue(int colIndex, int dataType)
		{
			if (colIndex < 0 || colIndex >= columns.Length) throw new IndexOutOfRangeException();
			if (position < 0 || position >= rows.Length) throw new InvalidOperationException("There is no row to read.");
			string text = rows[position].GetValue(columns[colIndex].GetColumnName());
			// A column the row lacks reads as null for every type.
			if (text == null) return null;
			int i; long l; double d; decimal m; DateTime t;
			switch (dataType)
			{
				case ColumnInfo.DATA_TYPE_BOOLEAN: return StringHelper.ToBool(text, false);
				case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT:
					// For example, "42" gives 42, but "4.2" fails the Integer style and comes back
					// as the text "4.2".
					if (int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out i)) return i;
					break;
				case ColumnInfo.DATA_TYPE_BIGINT:
					if (long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out l)) return l;
					break;
				case ColumnInfo.DATA_TYPE_DOUBLE: case ColumnInfo.DATA_TYPE_FLOAT:
					if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
					break;
				case ColumnInfo.DATA_TYPE_DECIMAL:
					if (decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out m)) return m;
					break;
				case ColumnInfo.DATA_TYPE_DATE: case ColumnInfo.DATA_TYPE_TIMESTAMP:
					if (DateTime.TryParseExact(text, dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out t) || DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out t)) return t;
					break;
			}
			// Other data types, and text that failed to parse, are returned as the raw string.
			return text;
		}
	}
}

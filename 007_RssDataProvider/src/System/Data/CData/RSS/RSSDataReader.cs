/*
 * Serves the rows that RSSCommand.ExecuteReader produced in one forward pass, turning each stored
 * text value into its column's .NET type on demand. Each row is a ConfigReader looked up by column
 * name, and each column carries a name, type, type name and size. Read moves a cursor that starts
 * before the first row. Every typed getter goes through GetValue's conversion, and GetSchemaTable
 * describes the columns for DataTable.Load and DataAdapter.Fill. Closing the reader also closes
 * the connection when the command ran with CloseConnection.
 */
namespace System.Data.CData.RSS
{
    using System.Collections;
    using System.Collections.Generic;
    using System.Data.Common;
    using System.Globalization;
    using RssDataProvider;

    /// <summary>Reads the rows of a command, forward only; each value in its column's type.</summary>
    public class RSSDataReader : DbDataReader
    {
        private readonly List<FeedColumn> columns;
        private readonly ItemList<ConfigReader> rows;
        /// <summary>
        /// The connection to close along with the reader; null unless CloseConnection was asked
        /// for.
        /// </summary>
        private readonly RSSConnection closeWith;
        /// <summary>
        /// -1 stands before the first row, and rows.Count stands past the last.
        /// </summary>
        private int index = -1;
        private bool closed;

        internal RSSDataReader(List<FeedColumn> columns, ItemList<ConfigReader> rows, RSSConnection closeWith)
        {
            this.columns = columns;
            this.rows = rows;
            this.closeWith = closeWith;
        }

        public override int Depth => 0;
        public override int FieldCount => columns.Count;
        public override bool HasRows => rows.Count > 0;
        public override bool IsClosed => closed;
        /// <summary>
        /// -1 because the reader never changes rows.
        /// </summary>
        public override int RecordsAffected => -1;

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));

        public override bool Read()
        {
            if (closed) throw new InvalidOperationException("Cannot read a closed data reader.");
            // The index stops at rows.Count, so Read after the end keeps returning false. Example:
            // with 2 rows, successive calls return true, true, false, false.
            if (index < rows.Count) index++;
            return index < rows.Count;
        }

        public override bool NextResult()
        {
            if (closed) throw new InvalidOperationException("Invalid attempt to call NextResult when reader is closed.");
            // There is only one result set; this moves past its rows, so later Reads return false.
            index = rows.Count;
            return false;
        }

        public override void Close()
        {
            // A second Close does nothing, so the connection is closed only once.
            if (closed) return;
            closed = true;
            if (closeWith != null) closeWith.Close();
        }

        public override string GetName(int ordinal) => columns[ordinal].Name;

        public override int GetOrdinal(string name)
        {
            int i = columns.FindIndex(c => c.Name == name);
            // An exact, case-sensitive match wins first; only then is case ignored. Example: with
            // columns Title and title, "title" finds the second and "TITLE" the first.
            if (i < 0) i = columns.FindIndex(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new IndexOutOfRangeException("Column not found: " + name + ".");
            return i;
        }

        public override string GetDataTypeName(int ordinal) => columns[ordinal].TypeName;

        public override Type GetFieldType(int ordinal) => columns[ordinal].Type;

        /// <summary>The value of a column in the current row: DBNull when the item lacks it or it does not read as the column's type.</summary>
        public override object GetValue(int ordinal)
        {
            if (closed) throw new InvalidOperationException("Cannot read a closed data reader.");
            if (index < 0) throw new InvalidOperationException("Cannot access values on result set without calling Read() at least once.");
            if (index >= rows.Count) throw new InvalidOperationException("Cannot read past the last record in the result set.");
            FeedColumn c = columns[ordinal];
            string text = rows[index].Get(c.Name);
            // Null means the item has no such value; this test comes before the string test, so a
            // missing string value is DBNull, not empty.
            if (text == null) return DBNull.Value;
            // Strings come back untrimmed, so blank text stays a string; other types treat blank
            // text as null.
            if (c.Type == typeof(string)) return text;
            if (text.Trim().Length == 0) return DBNull.Value;
            try
            {
                if (c.Type == typeof(DateTime))
                {
                    DateTime d;
                    // Dates parse with the invariant culture, and text without a zone is taken as
                    // local time; text that does not parse gives DBNull rather than an error.
                    return DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out d) ? (object)d : DBNull.Value;
                }
                // Booleans use StringUtil2.ToBoolean with false as its fallback.
                if (c.Type == typeof(bool)) return StringUtil2.ToBoolean(text, false);
                // Other types go through Convert.ChangeType on trimmed text. "12 " becomes 12,
                // while "abc" throws FormatException and "99999999999" for an Int32 column throws
                // OverflowException; both are turned into DBNull below. Any other exception, such
                // as InvalidCastException, escapes.
                return Convert.ChangeType(text.Trim(), c.Type, CultureInfo.InvariantCulture);
            }
            catch (FormatException)
            {
                return DBNull.Value;
            }
            catch (OverflowException)
            {
                return DBNull.Value;
            }
        }

        public override int GetValues(object[] values)
        {
            // Fills as many values as both the array and the columns allow and returns that count.
            int n = Math.Min(values.Length, columns.Count);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }

        /// <summary>
        /// Runs the full conversion, so text that fails to convert also counts as null.
        /// </summary>
        public override bool IsDBNull(int ordinal) => GetValue(ordinal) == DBNull.Value;

        /// <summary>
        /// The typed getters throw InvalidCastException on DBNull, through the direct casts for
        /// bool and DateTime and through Convert for the numbers.
        /// </summary>
        public override bool GetBoolean(int ordinal) => (bool)GetValue(ordinal);
        public override byte GetByte(int ordinal) => Convert.ToByte(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override char GetChar(int ordinal) => Convert.ToChar(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override DateTime GetDateTime(int ordinal) => (DateTime)GetValue(ordinal);
        public override decimal GetDecimal(int ordinal) => Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override double GetDouble(int ordinal) => Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override float GetFloat(int ordinal) => Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture);
        /// <summary>
        /// Parses the string form; a DBNull value becomes an empty string, which the Guid
        /// constructor rejects with FormatException.
        /// </summary>
        public override Guid GetGuid(int ordinal) => new Guid(GetString(ordinal));
        public override short GetInt16(int ordinal) => Convert.ToInt16(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override int GetInt32(int ordinal) => Convert.ToInt32(GetValue(ordinal), CultureInfo.InvariantCulture);
        public override long GetInt64(int ordinal) => Convert.ToInt64(GetValue(ordinal), CultureInfo.InvariantCulture);
        /// <summary>
        /// DBNull gives an empty string rather than an exception, and other values give their
        /// invariant-culture text.
        /// </summary>
        public override string GetString(int ordinal) => Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture);

        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
        {
            throw new NotSupportedException("The provider does not support bytes type now.");
        }

        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
        {
            string s = GetString(ordinal);
            // A null buffer asks only for the length of the whole value.
            if (buffer == null) return s.Length;
            // Copies what remains from dataOffset, up to length characters. Example: "feed" with
            // dataOffset 1 and length 10 copies 3 characters, and an offset equal to the length
            // copies none.
            int n = (int)Math.Max(0, Math.Min(length, s.Length - dataOffset));
            s.CopyTo((int)dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override IEnumerator GetEnumerator() => new DbEnumerator(this);

        /// <summary>The columns, as DataTable.Load and DataAdapter.Fill read them.</summary>
        public override DataTable GetSchemaTable()
        {
            DataTable t = new DataTable("SchemaTable");
            t.Columns.Add(SchemaTableColumn.ColumnName, typeof(string));
            t.Columns.Add(SchemaTableColumn.ColumnOrdinal, typeof(int));
            t.Columns.Add(SchemaTableColumn.ColumnSize, typeof(int));
            t.Columns.Add(SchemaTableColumn.NumericPrecision, typeof(short));
            t.Columns.Add(SchemaTableColumn.NumericScale, typeof(short));
            t.Columns.Add(SchemaTableColumn.DataType, typeof(Type));
            t.Columns.Add(SchemaTableColumn.ProviderType, typeof(int));
            t.Columns.Add(SchemaTableColumn.IsLong, typeof(bool));
            t.Columns.Add(SchemaTableColumn.AllowDBNull, typeof(bool));
            t.Columns.Add(SchemaTableOptionalColumn.IsReadOnly, typeof(bool));
            t.Columns.Add(SchemaTableColumn.IsUnique, typeof(bool));
            t.Columns.Add(SchemaTableColumn.IsKey, typeof(bool));
            t.Columns.Add(SchemaTableColumn.BaseColumnName, typeof(string));
            t.Columns.Add(SchemaTableColumn.BaseTableName, typeof(string));
            t.Columns.Add("DataTypeName", typeof(string));
            for (int i = 0; i < columns.Count; i++)
            {
                FeedColumn c = columns[i];
                // Every column is reported as nullable and read-only, not long, unique or a key,
                // with zero precision and scale, provider type 0 and no base table name.
                t.Rows.Add(c.Name, i, c.Size, (short)0, (short)0, c.Type, 0, false, true, true, false, false, c.Name, null, c.TypeName);
            }
            return t;
        }
    }
}

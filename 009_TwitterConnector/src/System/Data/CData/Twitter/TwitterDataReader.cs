/*
 * Wraps an IResultSet as a forward-only DbDataReader over a single result. The column metadata is
 * fetched once in the constructor and drives names, ordinals, field types and the schema table.
 * Values are read from the result set's current row on each call. The typed getters all go through
 * GetValue, so nulls arrive as DBNull and conversions use the invariant culture. Close releases
 * the result set and, with CommandBehavior.CloseConnection, the connection.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.Globalization;

using EvdeFen.Sql;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// Reads the rows of a TwitterCommand's result forward only.
    /// </summary>
    public class TwitterDataReader : DbDataReader
    {
        private readonly IResultSet results;
        private readonly CommandBehavior behavior;
        private readonly TwitterConnection connection;
        private readonly ColumnInfo[] columns;
        /// <summary>
        /// Set by Close; after that Read returns false and Close does nothing.
        /// </summary>
        private bool closed;

        internal TwitterDataReader(IResultSet results, CommandBehavior behavior, TwitterConnection connection)
        {
            this.results = results;
            this.behavior = behavior;
            this.connection = connection;
            // A null result set gives an empty column array, so FieldCount is 0 and GetOrdinal
            // throws for any name.
            this.columns = results != null ? results.GetMetadata() : new ColumnInfo[0];
        }

        public override bool Read()
        {
            // Returns false once closed or without a result set, and then does not touch the
            // result set again.
            return !closed && results != null && results.Next();
        }

        /// <summary>
        /// Only one result is exposed, so there is never a next one.
        /// </summary>
        public override bool NextResult() { return false; }
        public override int Depth { get { return 0; } }
        public override bool IsClosed { get { return closed; } }
        /// <summary>
        /// -1 when there is no result set.
        /// </summary>
        public override int RecordsAffected { get { return results != null ? results.GetRowsAffected() : -1; } }
        public override bool HasRows { get { return columns.Length > 0; } }
        public override int FieldCount { get { return columns.Length; } }

        public override void Close()
        {
            // A second call returns here, so the result set and connection are closed at most
            // once.
            if (closed)
                return;
            closed = true;
            if (results != null)
                results.Close();
            // The connection is closed only when the behavior passed to the constructor includes
            // CloseConnection.
            if ((behavior & CommandBehavior.CloseConnection) != 0 && connection != null)
                connection.Close();
        }

        public override string GetName(int ordinal) { return columns[ordinal].GetColumnName(); }

        public override int GetOrdinal(string name)
        {
            // Names are matched ordinally without regard to case; of two columns differing only by
            // case, the first wins.
            for (int i = 0; i < columns.Length; i++)
                if (string.Equals(columns[i].GetColumnName(), name, StringComparison.OrdinalIgnoreCase))
                    return i;
            throw new IndexOutOfRangeException("No column named " + name + ".");
        }

        public override object GetValue(int ordinal)
        {
            object value = results.GetValue(ordinal);
            // A null from the result set becomes DBNull.Value, so IsDBNull and the typed getters
            // see DBNull.
            return value ?? DBNull.Value;
        }

        public override int GetValues(object[] values)
        {
            // Fills up to the shorter of the array and the row: a 3-slot array on a 5-column row
            // gets 3 values and 3 is returned.
            int n = Math.Min(values.Length, columns.Length);
            for (int i = 0; i < n; i++)
                values[i] = GetValue(i);
            return n;
        }

        public override bool IsDBNull(int ordinal) { return GetValue(ordinal) == DBNull.Value; }

        public override object this[int ordinal] { get { return GetValue(ordinal); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }

        public override Type GetFieldType(int ordinal)
        {
            // Type codes not listed here map to string.
            switch (columns[ordinal].GetDataType())
            {
                case ColumnInfo.DATA_TYPE_BOOLEAN: return typeof(bool);
                case ColumnInfo.DATA_TYPE_DATE:
                case ColumnInfo.DATA_TYPE_TIMESTAMP: return typeof(DateTime);
                case ColumnInfo.DATA_TYPE_DECIMAL: return typeof(decimal);
                case ColumnInfo.DATA_TYPE_DOUBLE: return typeof(double);
                case ColumnInfo.DATA_TYPE_FLOAT: return typeof(float);
                case ColumnInfo.DATA_TYPE_INTEGER: return typeof(int);
                case ColumnInfo.DATA_TYPE_BIGINT: return typeof(long);
                case ColumnInfo.DATA_TYPE_BINARY: return typeof(byte[]);
                default: return typeof(string);
            }
        }

        /// <summary>
        /// Gives the CLR type's short name, for example "Int64" for a BIGINT column, not a SQL type
        /// name.
        /// </summary>
        public override string GetDataTypeName(int ordinal) { return GetFieldType(ordinal).Name; }

        private T As<T>(int ordinal)
        {
            // The invariant culture makes a string "1.5" become 1.5 whatever the thread culture; a
            // DBNull field cannot be converted and throws InvalidCastException.
            return (T)Convert.ChangeType(GetValue(ordinal), typeof(T), CultureInfo.InvariantCulture);
        }

        public override bool GetBoolean(int ordinal) { return As<bool>(ordinal); }
        public override byte GetByte(int ordinal) { return As<byte>(ordinal); }
        public override char GetChar(int ordinal) { return As<char>(ordinal); }
        public override DateTime GetDateTime(int ordinal) { return As<DateTime>(ordinal); }
        public override decimal GetDecimal(int ordinal) { return As<decimal>(ordinal); }
        public override double GetDouble(int ordinal) { return As<double>(ordinal); }
        public override float GetFloat(int ordinal) { return As<float>(ordinal); }
        /// <summary>
        /// Parses the field's text, so the column must hold a Guid in a string form Guid accepts.
        /// </summary>
        public override Guid GetGuid(int ordinal) { return new Guid(GetString(ordinal)); }
        public override short GetInt16(int ordinal) { return As<short>(ordinal); }
        public override int GetInt32(int ordinal) { return As<int>(ordinal); }
        public override long GetInt64(int ordinal) { return As<long>(ordinal); }
        /// <summary>
        /// Convert.ToString turns DBNull into "".
        /// </summary>
        public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture); }

        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
        {
            byte[] data = (byte[])GetValue(ordinal);
            // A null buffer asks only for the total length.
            if (buffer == null)
                return data.Length;
            // Copies what is left after dataOffset, capped at length: with 10 bytes, offset 4 and
            // length 8, n is 6.
            int n = (int)Math.Min(length, data.Length - dataOffset);
            Array.Copy(data, dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
        {
            // Works on the string form, so dataOffset and the result count characters.
            string data = GetString(ordinal);
            if (buffer == null)
                return data.Length;
            int n = (int)Math.Min(length, data.Length - dataOffset);
            data.CopyTo((int)dataOffset, buffer, bufferOffset, n);
            return n;
        }

        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }

        /// <summary>One row a column: its name, ordinal, size and type.</summary>
        public override DataTable GetSchemaTable()
        {
            DataTable table = new DataTable("SchemaTable");
            table.Columns.Add("ColumnName", typeof(string));
            table.Columns.Add("ColumnOrdinal", typeof(int));
            table.Columns.Add("ColumnSize", typeof(int));
            table.Columns.Add("DataType", typeof(Type));
            table.Columns.Add("AllowDBNull", typeof(bool));
            for (int i = 0; i < columns.Length; i++)
                table.Rows.Add(columns[i].GetColumnName(), i, columns[i].GetColumnSize(), GetFieldType(i), true);
            return table;
        }
    }
}

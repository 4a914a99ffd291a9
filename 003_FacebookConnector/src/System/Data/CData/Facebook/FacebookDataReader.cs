using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Facebook {
  public class FacebookDataReader: FacebookConnector.ResultSetDataReader {
    /// <summary>
    /// Built only inside the provider; behavior is the CommandBehavior flags passed as an int.
    /// </summary>
    internal FacebookDataReader(global::EvdeFen.Sql.IResultSet results, string schemaTableName, int behavior): base(results, schemaTableName, behavior) {
    }

    /// <summary>
    /// The finalizer closes the reader, so an unclosed reader is released when collected, though at
    /// an unpredictable time.
    /// </summary>
    ~FacebookDataReader() {
      Close();
    }

    #region  Events

    public event EventHandler Closed {
      add {
        // Forwards to the base class's Closed2 event.
        Closed2 += value;
      }

      remove {
        Closed2 -= value;
      }
    }
    #endregion

    #region  IDataRecord implementation
    #region  Properties

    /// <summary>
    /// Gets the value of a specified column inthe native format of the column value.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public override object this[int ordinal] {
      get {
        return GetValue(ordinal);
      }
    }

    /// <summary>
    /// Gets the value of a specified column inthe native format of the column value.
    /// </summary>
    /// <param name="name">the column name to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public override object this[string name] {
      get {
        // Throws on an unknown name, as GetOrdinal does.
        return this[base.GetOrdinal(name)];
      }
    }

    /// <summary>
    /// Gets the depth of nesting for the current row.
    /// </summary>
    /// <returns>The number of layers of nesting.</returns>
    public override int Depth {
      get {
        return GetNestingLevel();
      }
    }

    /// <summary>
    /// Gets the number of columns inthe current row.  Read-only.
    /// </summary>
    /// <returns>The number of columns inthe current row.</returns>
    public override int FieldCount {
      get {
        return GetColumnCount();
      }
    }

    /// <summary>
    /// Gets a value indicating whether the data reader contains any rows.  Read-only.
    /// </summary>
    /// <returns>True if the reader was generated with rows or False otherwise.</returns>
    public override bool HasRows {
      get {
        return HasRows2();
      }
    }

    /// <summary>
    /// Gets a value indicating whether the data reader is closed.  Read-only.
    /// </summary>
    /// <returns>True if the data reader is closed or False otherwise.</returns>
    public override bool IsClosed {
      get {
        return IsReaderClosed();
      }
    }

    /// <summary>
    /// Gets the number of rows changed, inserted, or deleted by execution of the SQL statement.  Read-only.
    /// </summary>
    /// <returns>The number of rows changed, inserted, or deleted.</returns>
    public override int RecordsAffected {
      get {
        return GetTotalRowsAffected();
      }
    }
    #endregion

    /// <summary>
    /// The number of fields exposed to the requestor.
    /// </summary>
    /// <returns>
    /// The readable field count
    /// </returns>
    public override int VisibleFieldCount {
      get {
        return base.VisibleFieldCount;
      }
    }
    #endregion

    #region  IDataReader implementation

    /// <summary>
    /// Advances the IDataReader to the next record.
    /// </summary>
    /// <returns>True if there are more rows or False otherwise.</returns>
    public override bool Read() {
      return base.Read();
    }

    /// <summary>
    /// Advances to the next result, if multiple result sets are returned.
    /// </summary>
    /// <returns>True if the command was successful or False otherwise.</returns>
    public override bool NextResult() {
      return base.NextResult();
    }

    /// <summary>
    /// Returns a System.Data.DataTable populated with schema information.  Note that not all
    /// providers populate all schema columns.  Additionally, some providers will define additional
    /// columns not described here.
    /// </summary>
    /// <returns>
    /// A populated Schema table with columns as denoted in the class description.
    /// </returns>
    public override DataTable GetSchemaTable() {
      return base.GetSchemaTable();
    }

    /// <summary>
    /// Closes the IDataReader Object.
    /// </summary>
    public override void Close() {
      base.Close();
    }

    /// <summary>
    /// Gets the column name.
    /// </summary>
    /// <param name="ordinal">The column index.</param>
    /// <returns>The column name.</returns>
    public override string GetName(int ordinal) {
      return base.GetName(ordinal);
    }

    /// <summary>
    /// Gets the value of a specified column inthe native format's column value.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public override object GetValue(int ordinal) {
      return base.GetValue(ordinal);
    }

    /// <summary>
    /// Gets the value of a specified column inthe native format's column value.
    /// </summary>
    /// <param name="name">the column name to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public object GetValue(string name) {
      return GetValue(GetOrdinal(name));
    }

    /// <summary>
    /// Fills an array with all the column values.
    /// </summary>
    /// <param name="values">The target array.</param>
    /// <returns>The number of columns retrieved.</returns>
    public override int GetValues(object[] values) {
      return base.GetValues(values);
    }

    /// <summary>
    /// Gets a value indicating whether the column is a database null.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>True if the column is a database null or False otherwise.</returns>
    public override bool IsDBNull(int ordinal) {
      return base.IsDBNull(ordinal);
    }

    /// <summary>
    /// Gets a value indicating whether the column is a database null.
    /// </summary>
    /// <param name="name">The column position to retrieve.</param>
    /// <returns>True if the column is a database null or False otherwise.</returns>
    public bool IsDBNull(string name) {
      return IsDBNull(GetOrdinal(name));
    }

    /// <summary>
    /// Gets the data type of the column.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The data type of the column.</returns>
    public override Type GetFieldType(int ordinal) {
      return base.GetFieldType(ordinal);
    }

    /// <summary>
    /// Gets the data type of the column.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The data type of the column.</returns>
    public Type GetFieldType(string name) {
      return GetFieldType(GetOrdinal(name));
    }

    /// <summary>
    /// Gets the SQL type name of the column.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The type of the column as the SQL type name.</returns>
    public override String GetDataTypeName(int ordinal) {
      return base.GetDataTypeName(ordinal);
    }

    /// <summary>
    /// Gets the SQL type name of the column.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The type of the column as the SQL type name.</returns>
    public string GetDataTypeName(string name) {
      return GetDataTypeName(GetOrdinal(name));
    }

    #region  Typesafe column accessors

    /// <summary>
    /// Gets the value of a boolean column in the native format.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public override bool GetBoolean(int ordinal) {
      return base.GetBoolean(ordinal);
    }

    /// <summary>
    /// Gets the value of a boolean column in the native format.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format inthe Common Language Runtime.</returns>
    public bool GetBoolean(string name) {
      return GetBoolean(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 8-bit unsigned integer value of the specified column.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override byte GetByte(int ordinal) {
      return base.GetByte(ordinal);
    }

    /// <summary>
    /// Gets the 8-bit unsigned integer value of the specified column.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public byte GetByte(string name) {
      return GetByte(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 8-bit signed integer value of the specified column.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public sbyte GetSByte(int ordinal) {
      // Reinterprets the byte bits, so 200 reads as -56.
      return (sbyte)base.GetByte(ordinal);
    }

    /// <summary>
    /// Gets the 8-bit signed integer value of the specified column.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public sbyte GetSByte(string name) {
      return (sbyte)GetByte(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the character value of the specified column.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override char GetChar(int ordinal) {
      return base.GetChar(ordinal);
    }

    /// <summary>
    /// Gets the character value of the specified column.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public char GetChar(string name) {
      return GetChar(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the date and time data value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override DateTime GetDateTime(int ordinal) {
      return base.GetDateTime(ordinal);
    }

    /// <summary>
    /// Gets the date and time data value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public DateTime GetDateTime(string name) {
      return GetDateTime(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the time data value at the specified index.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public TimeSpan GetTimeSpan(int ordinal) {
      return GetTimeSpan2(ordinal);
    }

    /// <summary>
    /// Gets the time data value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public TimeSpan GetTimeSpan(string name) {
      return GetTimeSpan2(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the decimal value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override decimal GetDecimal(int ordinal) {
      return base.GetDecimal(ordinal);
    }

    /// <summary>
    /// Gets the decimal value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public decimal GetDecimal(string name) {
      return GetDecimal(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the double-precision floating-point number of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override double GetDouble(int ordinal) {
      return base.GetDouble(ordinal);
    }

    /// <summary>
    /// Gets the double-precision floating-point number of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public double GetDouble(string name) {
      return GetDouble(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the single-precision floating-point number of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override float GetFloat(int ordinal) {
      return base.GetFloat(ordinal);
    }

    /// <summary>
    /// Gets the single-precision floating-point number of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public float GetFloat(string name) {
      return GetFloat(base.GetOrdinal(name));
    }

    /// <summary>
    /// Returns the GUID value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override Guid GetGuid(int ordinal) {
      return base.GetGuid(ordinal);
    }

    /// <summary>
    /// Returns the GUID value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public Guid GetGuid(string name) {
      return GetGuid(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 16-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override short GetInt16(int ordinal) {
      return base.GetInt16(ordinal);
    }

    /// <summary>
    /// Gets the 16-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public short GetInt16(string name) {
      return GetInt16(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 32-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override int GetInt32(int ordinal) {
      return base.GetInt32(ordinal);
    }

    /// <summary>
    /// Gets the 32-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public int GetInt32(string name) {
      return GetInt32(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 64-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override long GetInt64(int ordinal) {
      return base.GetInt64(ordinal);
    }

    /// <summary>
    /// Gets the 64-bit signed integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public long GetInt64(string name) {
      return GetInt64(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 16-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public ushort GetUInt16(int ordinal) {
      // Reinterprets the Int16 bits, so -1 reads as 65535; the column itself is read as signed.
      return (ushort)base.GetInt16(ordinal);
    }

    /// <summary>
    /// Gets the 16-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public ushort GetUInt16(string name) {
      return (ushort)GetInt16(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 32-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public uint GetUInt32(int ordinal) {
      // Same bit reinterpretation: Int32 -1 becomes 4294967295.
      return (uint)base.GetInt32(ordinal);
    }

    /// <summary>
    /// Gets the 32-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public uint GetUInt32(string name) {
      return (uint)GetInt32(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the 64-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public ulong GetUInt64(int ordinal) {
      // Int64 -1 becomes 18446744073709551615; values above Int64.MaxValue cannot come back
      // through this path.
      return (ulong)base.GetInt64(ordinal);
    }

    /// <summary>
    /// Gets the 64-bit unsigned integer value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public ulong GetUInt64(string name) {
      return (ulong)GetInt64(base.GetOrdinal(name));
    }

    /// <summary>
    /// Gets the string value of the specified field.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public override string GetString(int ordinal) {
      return base.GetString(ordinal);
    }

    /// <summary>
    /// Gets the string value of the specified field.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The value of the column inthe native format.</returns>
    public string GetString(string name) {
      return GetString(base.GetOrdinal(name));
    }
    #endregion

    /// <summary>
    /// Gets the column ordinal, given the name of the column.
    /// </summary>
    /// <param name="name">The name of the column.</param>
    /// <returns>The zero-based column ordinal.</returns>
    public override int GetOrdinal(string name) {
      return base.GetOrdinal(name);
    }

    /// <summary>
    /// Reads bytes from the specified column into the buffer.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The number of bytes read.</returns>
    public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) {
      return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
    }

    /// <summary>
    /// Reads bytes from the specified column into the buffer.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The number of bytes read.</returns>
    public long GetBytes(string name, long dataOffset, byte[] buffer, int bufferOffset, int length) {
      return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }

    /// <summary>
    /// Reads characters from the specified column into the buffer.
    /// </summary>
    /// <param name="ordinal">The column position to retrieve.</param>
    /// <returns>The number of characters read.</returns>
    public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) {
      return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
    }

    /// <summary>
    /// Reads characters from the specified column into the buffer.
    /// </summary>
    /// <param name="name">The column name to retrieve.</param>
    /// <returns>The number of characters read.</returns>
    public long GetChars(string name, long dataOffset, char[] buffer, int bufferOffset, int length) {
      return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }

    /// <summary>
    /// Gets the CDataBigDecimal value stored in the object at the given ordinal.
    /// </summary>
    /// <param name="ordinal">The index into the object.</param>
    /// <returns>The CDataBigDecimal value at the given object index.</returns>
    public CDataBigDecimal GetBigDecimal(int ordinal) {
      // GetSqlXml from the base class supplies the internal big decimal value used for the
      // wrapper.
      return new CDataBigDecimal(GetSqlXml(ordinal));
    }

    /// <summary>
    /// Gets the CDataBigDecimal value stored in the object with the given name.
    /// </summary>
    /// <param name="name">The name of the object to look for.</param>
    /// <returns>The CDataBigDecimal value for the object with the given name.</returns>
    public CDataBigDecimal GetBigDecimal(string name) {
      // Resolves the name through this class's GetOrdinal, which delegates to the base.
      return GetBigDecimal(this.GetOrdinal(name));
    }
    #endregion

    #region Warnings

    /// <summary>
    /// Gets the warnings generated by the last operation by the internal Command.
    /// </summary>
    /// <returns>A warning list that contains information of the non-fatal warnings.</returns>
    public override System.Collections.Generic.List<global::EvdeFen.Sql.SQLWarning> GetWarnings() {
      return base.GetWarnings();
    }

    public override void ClearWarnings() {
      base.ClearWarnings();
    }
    #endregion
  }
}

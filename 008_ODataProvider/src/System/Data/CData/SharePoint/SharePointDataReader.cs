/*
 * Reader over a result set that mostly forwards to the base reader and adds name overloads, each
 * resolving the column with GetOrdinal and then calling the ordinal version. Signed-byte and
 * unsigned getters call the base getter of the same width and cast the result. GetBigDecimal wraps
 * the base reader's native value in CDataBigDecimal, a thin wrapper exposing scale, precision,
 * sign and decimal text.
 */
using System.Collections.Generic;
using EvdeFen.Sql;

namespace System.Data.CData.SharePoint {
  public class SharePointDataReader : ODataProvider.DataReaderBase {
    /// <summary>
    /// Only code inside the assembly can create a reader; all three arguments go unchanged to the
    /// base constructor.
    /// </summary>
    internal SharePointDataReader(IResultSet results, string schemaTableName, int behavior) 
	  : base(results, schemaTableName, behavior) {
		}
		/// <summary>
		/// Calls Close when the reader is finalized, so a reader never closed explicitly is still
		/// closed during garbage collection.
		/// </summary>
		~SharePointDataReader() {
      Close();
    }
    /// <summary>
    /// Hides the base event; handlers go onto the inherited closed delegate.
    /// </summary>
    new public event EventHandler Closed {
      add { closed += value; }
      remove { closed -= value; }
    }
    public override Object this[int ordinal] {
      get {
        Object obj = GetValue(ordinal);
        return obj; 
      }
    }

    /// <summary>
    /// Name lookup is two steps, name to ordinal and then the same GetValue path the integer
    /// indexer uses.
    /// </summary>
    public override Object this[String name] {
      get { 
        Object retVal = this[GetOrdinal(name)];
        return retVal; 
        }
    }

    public override int Depth {
      get {
        return GetDepth();
      }
    }

    public override int FieldCount {
      get {
        return GetFieldCount();
      }
    }

    public override bool HasRows {
      get {
        return GetHasRows();
      }
    }

    public override bool IsClosed {
      get {
        return GetIsClosed();
      }
    }

    public override int RecordsAffected {
      get {
        return GetRecordsAffected();
      }
    }

    public override int VisibleFieldCount {
      get {
        return base.VisibleFieldCount;
      }
    }

    public override bool Read() {
      return base.Read();
    }

    public override bool NextResult() {
      return base.NextResult();
    }
    
    public override DataTable GetSchemaTable() {
      return base.GetSchemaTable();
    }

    public override void Close() {
      base.Close();
    }

    public override string GetName(int ordinal) {
      return base.GetName(ordinal);
    }
    
    #region data retrieval methods
    
    public override Object GetValue(int ordinal) {
      return base.GetValue(ordinal);
    }

    public Object GetValue(String name) {
      return GetValue(GetOrdinal(name));
    }

    public override int GetValues(object[] values) {
      return base.GetValues(values);
    }

    public override bool IsDBNull(int ordinal) {
      return base.IsDBNull(ordinal);
    }

    public bool IsDBNull(String name) {
      return IsDBNull(GetOrdinal(name));
    }

    public override Type GetFieldType(int ordinal) {
      return base.GetFieldType(ordinal);
    }

    public Type GetFieldType(String name) {
      return GetFieldType(GetOrdinal(name));
    }

    public override String GetDataTypeName(int ordinal) {
      return base.GetDataTypeName(ordinal);
    }

    public String GetDataTypeName(String name) {
      return GetDataTypeName(GetOrdinal(name));
    }

    public override bool GetBoolean(int ordinal) {
      return base.GetBoolean(ordinal);
    }

    public bool GetBoolean(String name) {
      return GetBoolean(GetOrdinal(name));
    }

    public override byte GetByte(int ordinal) {
      return (byte) base.GetByte(ordinal);
    }

    public byte GetByte(String name) {
      return (byte) GetByte(GetOrdinal(name));
    }
    /// <summary>
    /// Reinterprets the byte as signed under default unchecked arithmetic, e.g. 200 becomes -56.
    /// </summary>
    public sbyte GetSByte(int ordinal) {
      return (sbyte) base.GetByte(ordinal);
    }
    public sbyte GetSByte(string name) {
      return (sbyte) GetByte(GetOrdinal(name));
    }

    public override char GetChar(int ordinal) {
      return base.GetChar(ordinal);
    }

    public char GetChar(String name) {
      return GetChar(GetOrdinal(name));
    }

    public override DateTime GetDateTime(int ordinal) {
      return base.GetDateTime(ordinal);
    }

    public DateTime GetDateTime(String name) {
      return GetDateTime(GetOrdinal(name));
    }

    /// <summary>
    /// There is no base override for TimeSpan; both overloads read through ReadTimeSpan.
    /// </summary>
    public TimeSpan GetTimeSpan(int ordinal) {
      return ReadTimeSpan(ordinal);
    }

    public TimeSpan GetTimeSpan(String name) {
      return ReadTimeSpan(GetOrdinal(name));
    }

    public override decimal GetDecimal(int ordinal) {
      return base.GetDecimal(ordinal);
    }

    public decimal GetDecimal(String name) {
      return GetDecimal(GetOrdinal(name));
    }

    public override double GetDouble(int ordinal) {
      return base.GetDouble(ordinal);
    }

    public double GetDouble(String name) {
      return GetDouble(GetOrdinal(name));
    }

    public override float GetFloat(int ordinal) {
      return base.GetFloat(ordinal);
    }

    public float GetFloat(String name) {
      return GetFloat(GetOrdinal(name));
    }

    public override Guid GetGuid(int ordinal) {
      return base.GetGuid(ordinal);
    }

    public Guid GetGuid(String name) {
      return GetGuid(GetOrdinal(name));
    }

    public override short GetInt16(int ordinal) {
      return base.GetInt16(ordinal);
    }

    public short GetInt16(String name) {
      return GetInt16(GetOrdinal(name));
    }

    public override int GetInt32(int ordinal) {
      return base.GetInt32(ordinal);
    }

    public int GetInt32(String name) {
      return GetInt32(GetOrdinal(name));
    }

    public override long GetInt64(int ordinal) {
      return base.GetInt64(ordinal);
    }

    public long GetInt64(String name) {
      return GetInt64(GetOrdinal(name));
    }

    /// <summary>
    /// Reads a signed 16-bit value and reinterprets its bits under default unchecked arithmetic,
    /// e.g. -1 becomes 65535.
    /// </summary>
    public ushort GetUInt16(int ordinal) {
      return (ushort) base.GetInt16(ordinal);
    }

    public ushort GetUInt16(string name) {
      return (ushort) GetInt16(GetOrdinal(name));
    }

    /// <summary>
    /// Same reinterpretation at 32 bits: -1 becomes 4294967295.
    /// </summary>
    public uint GetUInt32(int ordinal) {
      return (uint) base.GetInt32(ordinal);
    }

    public uint GetUInt32(string name) {
      return (uint) GetInt32(GetOrdinal(name));
    }

    /// <summary>
    /// Same reinterpretation at 64 bits: -1 becomes 18446744073709551615.
    /// </summary>
    public ulong GetUInt64(int ordinal) {
      return (ulong) base.GetInt64(ordinal);
    }

    public ulong GetUInt64(string name) {
      return (ulong) GetInt64(GetOrdinal(name));
    }

    public override string GetString(int ordinal) {
      return base.GetString(ordinal);
    }

    public string GetString(String name) {
      return GetString(GetOrdinal(name));
    }

    public override int GetOrdinal(string name) {
      return base.GetOrdinal(name);
    }

    public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) {
      return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
    }

    public long GetBytes(String name, long dataOffset, byte[] buffer, int bufferOffset, int length) {
      return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }

    public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) {
      return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
    }

    public long GetChars(String name, long dataOffset, char[] buffer, int bufferOffset, int length) {
      return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
    }

    /// <summary>
    /// Each call builds a new wrapper around the native value for the current row.
    /// </summary>
    public CDataBigDecimal GetBigDecimal(int ordinal) {
      return new CDataBigDecimal(GetNativeBigDecimal(ordinal));
    }

    public CDataBigDecimal GetBigDecimal(String name) {
      return GetBigDecimal(GetOrdinal(name));
    }

    public override System.Collections.Generic.List<global::EvdeFen.Sql.SQLWarning> GetWarnings() {
      return base.GetWarnings();
    }
    public override void ClearWarnings() {
      base.ClearWarnings();
    }

    #endregion
  }

  /// <summary>
  /// Its constructor is internal, so code outside the assembly cannot create one directly and gets
  /// it from GetBigDecimal.
  /// </summary>
  public class CDataBigDecimal {
    private ODataProvider.NativeBigDecimal _bigDecimal;

    internal CDataBigDecimal(ODataProvider.NativeBigDecimal bigDecimal) {
      _bigDecimal = bigDecimal;
    }

    public int GetScale() {
      return _bigDecimal.GetScale();
    }

    public int GetPrecision() {
      return _bigDecimal.GetPrecision();
    }

    public bool IsPositive() {
      return _bigDecimal.IsPositive();
    }

    /// <summary>
    /// Gives the native value's decimal text rather than the type name.
    /// </summary>
    public override string ToString() {
      return _bigDecimal.ToDecimalString();
    }
  }
}

/*
 * Exposes a query result set through the ADO.NET data reader surface, with every member delegating
 * to DataReaderBase, which holds the result set, cursor, closed state and warnings. Each typed
 * getter comes in an ordinal form and a by-name form that first resolves the name with GetOrdinal,
 * so both forms read the same column. The signed-byte and unsigned getters cast the result of the
 * matching signed or unsigned base getter instead of converting with range checks. GetBigDecimal
 * wraps the base value in the public CDataBigDecimal type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;
using GoogleSheets;

namespace System.Data.CData.GoogleSheets {
	public class GoogleSheetsDataReader : DataReaderBase {
		/// <summary>
		/// Internal, so readers come only from within this provider; the results, schema table name
		/// and behavior flags go straight to the base class.
		/// </summary>
		internal GoogleSheetsDataReader(IResultSet results, string schemaTableName, int behavior)
			: base(results, schemaTableName, behavior) {
		}

		/// <summary>
		/// The finalizer closes the reader when it is collected without an explicit Close.
		/// </summary>
		~GoogleSheetsDataReader() {
			Close();
		}

		/// <summary>
		/// Subscriptions are stored on the base class's ClosedEvent.
		/// </summary>
		public event EventHandler Closed {
			add {
				ClosedEvent += value;
			}
			remove {
				ClosedEvent -= value;
			}
		}

		public override object this[int ordinal] {
			get {
				return GetValue(ordinal);
			}
		}

		/// <summary>
		/// The name is turned into an ordinal first, so an unknown name fails in GetOrdinal before
		/// any value is read.
		/// </summary>
		public override object this[string name] {
			get {
				return this[GetOrdinal(name)];
			}
		}

		public override int Depth {
			get { return GetDepth(); }
		}

		public override int FieldCount {
			get { return GetFieldCount(); }
		}

		public override bool HasRows {
			get { return GetHasRows(); }
		}

		public override bool IsClosed {
			get { return GetIsClosed(); }
		}

		public override int RecordsAffected {
			get { return GetRecordsAffected(); }
		}

		public override int VisibleFieldCount {
			get { return base.VisibleFieldCount; }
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

		public override object GetValue(int ordinal) {
			return base.GetValue(ordinal);
		}

		public object GetValue(string name) {
			return GetValue(GetOrdinal(name));
		}

		public override int GetValues(object[] values) {
			return base.GetValues(values);
		}

		public override bool IsDBNull(int ordinal) {
			return base.IsDBNull(ordinal);
		}

		public bool IsDBNull(string name) {
			return IsDBNull(GetOrdinal(name));
		}

		public override Type GetFieldType(int ordinal) {
			return base.GetFieldType(ordinal);
		}

		public Type GetFieldType(string name) {
			return GetFieldType(GetOrdinal(name));
		}

		public override string GetDataTypeName(int ordinal) {
			return base.GetDataTypeName(ordinal);
		}

		public string GetDataTypeName(string name) {
			return GetDataTypeName(GetOrdinal(name));
		}

		public override bool GetBoolean(int ordinal) {
			return base.GetBoolean(ordinal);
		}

		public bool GetBoolean(string name) {
			return GetBoolean(GetOrdinal(name));
		}

		public override byte GetByte(int ordinal) {
			return base.GetByte(ordinal);
		}

		public byte GetByte(string name) {
			return GetByte(GetOrdinal(name));
		}

		/// <summary>
		/// The byte from the base getter is cast to sbyte, which in the default unchecked context
		/// keeps the bits: 200 reads as -56.
		/// </summary>
		public sbyte GetSByte(int ordinal) {
			return (sbyte)base.GetByte(ordinal);
		}

		public sbyte GetSByte(string name) {
			return (sbyte)GetByte(GetOrdinal(name));
		}

		public override char GetChar(int ordinal) {
			return base.GetChar(ordinal);
		}

		public char GetChar(string name) {
			return GetChar(GetOrdinal(name));
		}

		public override DateTime GetDateTime(int ordinal) {
			return base.GetDateTime(ordinal);
		}

		public DateTime GetDateTime(string name) {
			return GetDateTime(GetOrdinal(name));
		}

		public TimeSpan GetTimeSpan(int ordinal) {
			return base.GetTimeSpan(ordinal);
		}

		public TimeSpan GetTimeSpan(string name) {
			return GetTimeSpan(GetOrdinal(name));
		}

		public override decimal GetDecimal(int ordinal) {
			return base.GetDecimal(ordinal);
		}

		public decimal GetDecimal(string name) {
			return GetDecimal(GetOrdinal(name));
		}

		public override double GetDouble(int ordinal) {
			return base.GetDouble(ordinal);
		}

		public double GetDouble(string name) {
			return GetDouble(GetOrdinal(name));
		}

		public override float GetFloat(int ordinal) {
			return base.GetFloat(ordinal);
		}

		public float GetFloat(string name) {
			return GetFloat(GetOrdinal(name));
		}

		public override Guid GetGuid(int ordinal) {
			return base.GetGuid(ordinal);
		}

		public Guid GetGuid(string name) {
			return GetGuid(GetOrdinal(name));
		}

		public override short GetInt16(int ordinal) {
			return base.GetInt16(ordinal);
		}

		public short GetInt16(string name) {
			return GetInt16(GetOrdinal(name));
		}

		public override int GetInt32(int ordinal) {
			return base.GetInt32(ordinal);
		}

		public int GetInt32(string name) {
			return GetInt32(GetOrdinal(name));
		}

		public override long GetInt64(int ordinal) {
			return base.GetInt64(ordinal);
		}

		public long GetInt64(string name) {
			return GetInt64(GetOrdinal(name));
		}

		/// <summary>
		/// Reads a 16-bit signed value and reinterprets its bits, so -1 becomes 65535; GetUInt32
		/// and GetUInt64 follow the same rule with 32 and 64 bits.
		/// </summary>
		public UInt16 GetUInt16(int ordinal) {
			return (ushort)base.GetInt16(ordinal);
		}

		public UInt16 GetUInt16(string name) {
			return (ushort)GetInt16(GetOrdinal(name));
		}

		public UInt32 GetUInt32(int ordinal) {
			return (uint)base.GetInt32(ordinal);
		}

		public UInt32 GetUInt32(string name) {
			return (uint)GetInt32(GetOrdinal(name));
		}

		public UInt64 GetUInt64(int ordinal) {
			return (ulong)base.GetInt64(ordinal);
		}

		public UInt64 GetUInt64(string name) {
			return (ulong)GetInt64(GetOrdinal(name));
		}

		public override string GetString(int ordinal) {
			return base.GetString(ordinal);
		}

		public string GetString(string name) {
			return GetString(GetOrdinal(name));
		}

		public override int GetOrdinal(string name) {
			return base.GetOrdinal(name);
		}

		/// <summary>
		/// Copies up to length bytes from dataOffset in the column into buffer at bufferOffset; the
		/// base class returns the count.
		/// </summary>
		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) {
			return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
		}

		public long GetBytes(string name, long dataOffset, byte[] buffer, int bufferOffset, int length) {
			return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
		}

		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) {
			return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
		}

		public long GetChars(string name, long dataOffset, char[] buffer, int bufferOffset, int length) {
			return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length);
		}

		/// <summary>
		/// Each call wraps the base value in a new CDataBigDecimal.
		/// </summary>
		public CDataBigDecimal GetBigDecimal(int ordinal) {
			return new CDataBigDecimal(base.GetBigDecimal(ordinal));
		}

		public CDataBigDecimal GetBigDecimal(string name) {
			return GetBigDecimal(GetOrdinal(name));
		}

		/// <summary>
		/// Warnings are held by the base class, and ClearWarnings below empties them there.
		/// </summary>
		public override List<SQLWarning> GetWarnings() {
			return base.GetWarnings();
		}

		public override void ClearWarnings() {
			base.ClearWarnings();
		}
	}
}

/*
 * Wraps an engine result set as an ADO.NET data reader: the constructor caches the column metadata
 * once, Read advances the result set, and every typed getter goes through GetValue, which turns a
 * null engine value into DBNull and refuses to read before a row is current. GetHasRows may look
 * one row ahead and keep the answer in peeked, and the next Read uses that row instead of skipping
 * it. Close closes the result set once and then raises ClosedHandlers. Warnings and the procedure
 * monitor work only when the result set implements the matching interface.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The base of the public data reader: it reads an engine result set row by row, gives its
	/// values as the columns' .NET types, and tells the command when it is closed.
	/// </summary>
	public abstract class DataReaderBase : DbDataReader {
		private readonly IResultSet results;
		private readonly string schemaTableName;
		private readonly int behavior;
		/// <summary>
		/// Never null: an empty array when there is no result set or it gives no metadata, so
		/// FieldCount is 0 and every ordinal is out of range.
		/// </summary>
		private ColumnInfo[] metadata;
		private bool closed;
		private bool hasRow;
		/// <summary>
		/// Null means no look-ahead is pending; true or false is the answer of a Next call made by
		/// GetHasRows that Read has not used yet.
		/// </summary>
		private bool? peeked;
		protected internal EventHandler ClosedHandlers;
		private EventHandler storedProcedureMonitor;

		internal DataReaderBase(IResultSet results, string schemaTableName, int behavior) {
			this.results = results;
			this.schemaTableName = schemaTableName;
			this.behavior = behavior;
			this.metadata = results == null ? new ColumnInfo[0] : results.GetMetadata() ?? new ColumnInfo[0];
		}

		internal void AddStoredProcedureMonitor(EventHandler monitor) { storedProcedureMonitor += monitor; }
		internal void ConnectionOpen(object context) { }

		/// <summary>Tells the procedure monitor of output values when the result carries them.</summary>
		internal void Execute() {
			// The result set itself is passed as the sender, so the monitor can read its output
			// values.
			if (results is ISPResultSet && storedProcedureMonitor != null) storedProcedureMonitor(results, EventArgs.Empty);
		}

		protected int GetDepth() { return 0; }
		protected int GetFieldCount() { return metadata.Length; }
		protected bool GetIsClosed() { return closed; }
		/// <summary>
		/// -1 stands for no result set.
		/// </summary>
		protected int GetRecordsAffected() { return results == null ? -1 : results.GetRowsAffected(); }

		/// <summary>Whether the result has a row still to read (looked ahead once if no row was read yet).</summary>
		protected bool GetHasRows() {
			// Once a row is current the answer is true without touching the result set.
			if (hasRow) return true;
			// Looks ahead at most once; after Close, or with no result set, peeked stays null and
			// the answer is false.
			if (peeked == null && results != null && !closed) peeked = results.Next();
			return peeked == true;
		}

		public override bool Read() {
			if (closed || results == null) return false;
			// Uses the pending look-ahead instead of calling Next again, which would lose the row
			// GetHasRows already moved onto.
			if (peeked != null) { hasRow = peeked.Value; peeked = null; return hasRow; }
			hasRow = results.Next();
			return hasRow;
		}

		public override bool NextResult() { return false; }

		public override void Close() {
			// Makes Close idempotent, so the result set is closed and ClosedHandlers are raised
			// only once.
			if (closed) return;
			closed = true;
			if (results != null) results.Close();
			EventHandler h = ClosedHandlers;
			if (h != null) h(this, EventArgs.Empty);
		}

		/// <summary>
		/// A column alias wins over the column name.
		/// </summary>
		public override string GetName(int ordinal) { return Column(ordinal).GetColumnAlias() ?? Column(ordinal).GetColumnName(); }

		public override int GetOrdinal(string name) {
			// Case-insensitive, and the first match wins when two columns share a name.
			for (int i = 0; i < metadata.Length; i++) if (string.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
			throw new IndexOutOfRangeException(MessageFormatter.Format("The column {0} is not in the result.", name));
		}

		private ColumnInfo Column(int ordinal) {
			if (ordinal < 0 || ordinal >= metadata.Length) throw new IndexOutOfRangeException(MessageFormatter.Format("Invalid column index [{0}].", ordinal));
			return metadata[ordinal];
		}

		public override object GetValue(int ordinal) {
			// Checks the range first, so a bad ordinal throws IndexOutOfRangeException even when
			// no row is current.
			Column(ordinal);
			if (!hasRow) throw new InvalidOperationException("There is no row to read.");
			return results.GetValue(ordinal) ?? DBNull.Value;
		}

		public override int GetValues(object[] values) {
			// Fills only what fits: for a 3-slot array and 5 columns, the first 3 values are
			// copied and 3 is returned.
			int n = Math.Min(values.Length, metadata.Length);
			for (int i = 0; i < n; i++) values[i] = GetValue(i);
			return n;
		}

		public override bool IsDBNull(int ordinal) { return GetValue(ordinal) == DBNull.Value; }

		public override Type GetFieldType(int ordinal) {
			switch (Column(ordinal).GetDataType()) {
				case ColumnInfo.DATA_TYPE_BOOLEAN: return typeof(bool);
				// Small integer types widen to int; any data type not listed is read as string.
				case ColumnInfo.DATA_TYPE_INTEGER: case ColumnInfo.DATA_TYPE_SMALLINT: case ColumnInfo.DATA_TYPE_TINYINT: return typeof(int);
				case ColumnInfo.DATA_TYPE_BIGINT: return typeof(long);
				case ColumnInfo.DATA_TYPE_DOUBLE: case ColumnInfo.DATA_TYPE_FLOAT: return typeof(double);
				case ColumnInfo.DATA_TYPE_DECIMAL: return typeof(decimal);
				case ColumnInfo.DATA_TYPE_DATE: case ColumnInfo.DATA_TYPE_TIMESTAMP: return typeof(DateTime);
				case ColumnInfo.DATA_TYPE_TIME: return typeof(TimeSpan);
				case ColumnInfo.DATA_TYPE_BINARY: return typeof(byte[]);
				default: return typeof(string);
			}
		}

		public override string GetDataTypeName(int ordinal) { return Column(ordinal).GetDataTypeName(); }

		/// <summary>
		/// The columns of the result, one row each (ColumnName, ColumnOrdinal, DataType, ...). The
		/// service leaves out the fields an item does not have, so only key columns are reported as
		/// never null.
		/// </summary>
		public override DataTable GetSchemaTable() {
			DataTable table = new DataTable(schemaTableName ?? "SchemaTable");
			table.Columns.Add("ColumnName"); table.Columns.Add("ColumnOrdinal", typeof(int)); table.Columns.Add("ColumnSize", typeof(int));
			table.Columns.Add("DataType", typeof(Type)); table.Columns.Add("DataTypeName"); table.Columns.Add("AllowDBNull", typeof(bool));
			table.Columns.Add("IsKey", typeof(bool)); table.Columns.Add("IsReadOnly", typeof(bool)); table.Columns.Add("BaseTableName"); table.Columns.Add("BaseColumnName");
			for (int i = 0; i < metadata.Length; i++) {
				ColumnInfo c = metadata[i];
				// AllowDBNull is the negation of IsKey, so only key columns are reported as never
				// null.
				table.Rows.Add(GetName(i), i, c.GetColumnSize(), GetFieldType(i), c.GetDataTypeName(), !c.GetIsKey(), c.GetIsKey(), c.GetIsReadonly(), c.GetTableName(), c.GetColumnName());
			}
			return table;
		}

		/// <summary>
		/// The enumerator closes the connection at the end only when the CloseConnection bit is set
		/// in behavior.
		/// </summary>
		public override IEnumerator GetEnumerator() { return new DbEnumerator(this, (behavior & (int)CommandBehavior.CloseConnection) != 0); }

		/// <summary>
		/// The value goes to ChangeType as it is, including DBNull, and is converted with the
		/// invariant culture.
		/// </summary>
		private T As<T>(int ordinal) { return (T)System.Convert.ChangeType(GetValue(ordinal), typeof(T), CultureInfo.InvariantCulture); }

		/// <summary>
		/// A value that is not a bool is read as text by ParseBool, with false as its default.
		/// </summary>
		public override bool GetBoolean(int ordinal) { object v = GetValue(ordinal); return v is bool ? (bool)v : ConnectionStringUtil.ParseBool(System.Convert.ToString(v, CultureInfo.InvariantCulture), false); }
		public override byte GetByte(int ordinal) { return As<byte>(ordinal); }
		public override char GetChar(int ordinal) { object v = GetValue(ordinal); return v is string ? ((string)v)[0] : As<char>(ordinal); }
		public override DateTime GetDateTime(int ordinal) { object v = GetValue(ordinal); return v is DateTime ? (DateTime)v : DateTime.Parse(System.Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture); }
		public override decimal GetDecimal(int ordinal) { return As<decimal>(ordinal); }
		public override double GetDouble(int ordinal) { return As<double>(ordinal); }
		public override float GetFloat(int ordinal) { return As<float>(ordinal); }
		public override Guid GetGuid(int ordinal) { object v = GetValue(ordinal); return v is Guid ? (Guid)v : new Guid(System.Convert.ToString(v, CultureInfo.InvariantCulture)); }
		public override short GetInt16(int ordinal) { return As<short>(ordinal); }
		public override int GetInt32(int ordinal) { return As<int>(ordinal); }
		public override long GetInt64(int ordinal) { return As<long>(ordinal); }
		/// <summary>
		/// Unlike the other getters, this one gives null for DBNull.
		/// </summary>
		public override string GetString(int ordinal) { object v = GetValue(ordinal); return v == DBNull.Value ? null : System.Convert.ToString(v, CultureInfo.InvariantCulture); }

		protected TimeSpan ReadTimeSpan(int ordinal) { object v = GetValue(ordinal); return v is TimeSpan ? (TimeSpan)v : TimeSpan.Parse(System.Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture); }
		internal BigDecimalValue ReadBigDecimal(int ordinal) { return new BigDecimalValue(GetDecimal(ordinal)); }

		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) {
			// A value that is not a byte array, including DBNull, is read as empty.
			byte[] data = GetValue(ordinal) as byte[] ?? new byte[0];
			// A null buffer asks only for the total length.
			if (buffer == null) return data.Length;
			// Clamps the count: for 10 bytes, dataOffset 8 and length 5, min(5, 2) gives 2 bytes
			// copied; an offset past the end gives 0.
			int n = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
			Array.Copy(data, dataOffset, buffer, bufferOffset, n);
			return n;
		}

		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) {
			// DBNull becomes an empty string, so the length is 0.
			string data = GetString(ordinal) ?? "";
			if (buffer == null) return data.Length;
			int n = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
			data.CopyTo((int)dataOffset, buffer, bufferOffset, n);
			return n;
		}

		public virtual List<SQLWarning> GetWarnings() {
			List<SQLWarning> warnings = new List<SQLWarning>();
			IWarningsSupport w = results as IWarningsSupport;
			// Each call returns a new list, which is empty when the result set does not implement
			// IWarningsSupport.
			if (w != null && w.GetWarnings() != null) warnings.AddRange(w.GetWarnings());
			return warnings;
		}

		public virtual void ClearWarnings() {
			IWarningsSupport w = results as IWarningsSupport;
			// Does nothing when the result set does not implement IWarningsSupport.
			if (w != null) w.ClearWarnings();
		}
	}
}

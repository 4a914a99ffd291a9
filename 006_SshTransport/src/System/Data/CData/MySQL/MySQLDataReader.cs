/*
 * Exposes a provider IResultSet as a DbDataReader. Column metadata is cached, so names, ordinals
 * and types come from it. Read advances the result and records whether a row is current, and every
 * value getter works through GetValue on that row. NextResult swaps in the next result's metadata,
 * and Close releases the result before an optional connection close and the Closed event.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;
using SshTransport;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// Reads the rows of a MySQLCommand's result, forward only. Column names, types and values come
	/// from the result set of the provider; DATE values are given as DateTime, SQL NULL as DBNull.
	/// </summary>
	public class MySQLDataReader : DbDataReader
	{
		private IResultSet result;
		private readonly MySQLCommand command;
		private readonly CommandBehavior behavior;
		/// <summary>
		/// Metadata of the current result; never null, empty when there is none, and replaced by
		/// NextResult.
		/// </summary>
		private ColumnInfo[] columns;
		private bool closed;
		/// <summary>
		/// Set by Read; GetValue and every getter built on it throw while it is false.
		/// </summary>
		private bool hasRow;

		public event EventHandler Closed;

		internal MySQLDataReader(IResultSet result, MySQLCommand command, CommandBehavior behavior)
		{
			this.result = result;
			this.command = command;
			this.behavior = behavior;
			columns = result == null ? new ColumnInfo[0] : (result.GetMetadata() ?? new ColumnInfo[0]);
		}

		public override int Depth { get { return 0; } }
		public override int FieldCount { get { return columns.Length; } }
		/// <summary>
		/// Answers from the metadata alone: true whenever the result has at least one column,
		/// without looking for a row.
		/// </summary>
		public override bool HasRows { get { return columns.Length > 0; } }
		public override bool IsClosed { get { return closed; } }
		public override int RecordsAffected { get { return result == null ? -1 : result.GetRowsAffected(); } }

		public override bool Read()
		{
			// A closed reader, a null result or an empty column list gives false without touching
			// the result.
			if (closed || result == null || columns.Length == 0) return false;
			if ((behavior & CommandBehavior.SchemaOnly) != 0) return false;
			try
			{
				hasRow = result.Next();
			}
			catch (Exception e)
			{
				// Provider exceptions are passed through ExceptionTranslator and the translated
				// exception is thrown.
				throw ExceptionTranslator.Translate(e);
			}
			return hasRow;
		}

		public override bool NextResult()
		{
			IMultipleResultSet multiple = result as IMultipleResultSet;
			// A result that is not an IMultipleResultSet offers no further result, so false.
			if (closed || multiple == null) return false;
			try
			{
				if (!multiple.NextResult()) return false;
			}
			catch (Exception e)
			{
				throw ExceptionTranslator.Translate(e);
			}
			// The new result's metadata replaces the cache, so FieldCount, GetName and
			// GetFieldType now describe it.
			columns = result.GetMetadata() ?? new ColumnInfo[0];
			return true;
		}

		public override void Close()
		{
			// Closing twice does nothing, so the result is closed and Closed is raised at most
			// once.
			if (closed) return;
			closed = true;
			if (result != null) result.Close();
			// With CloseConnection the command's connection is closed too, after the result.
			if ((behavior & CommandBehavior.CloseConnection) != 0 && command != null && command.Connection != null) command.Connection.Close();
			EventHandler handler = Closed;
			if (handler != null) handler(this, EventArgs.Empty);
		}

		public override string GetName(int ordinal) { return columns[ordinal].GetColumnAlias() ?? columns[ordinal].GetColumnName(); }

		public override int GetOrdinal(string name)
		{
			for (int i = 0; i < columns.Length; i++)
			{
				// Matching ignores case, and with duplicate names the first column wins; for
				// example, "ID" finds a column aliased "id".
				if (string.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
			}
			throw new IndexOutOfRangeException("The column '" + name + "' cannot be found in result.");
		}

		public override string GetDataTypeName(int ordinal) { return columns[ordinal].GetDataTypeName(); }

		public override Type GetFieldType(int ordinal)
		{
			switch (columns[ordinal].GetDataType())
			{
				case ColumnInfo.DATA_TYPE_BINARY: return typeof(byte[]);
				case ColumnInfo.DATA_TYPE_TINYINT: return typeof(sbyte);
				case ColumnInfo.DATA_TYPE_BOOLEAN: return typeof(bool);
				case ColumnInfo.DATA_TYPE_DATE:
				case ColumnInfo.DATA_TYPE_TIMESTAMP: return typeof(DateTime);
				case ColumnInfo.DATA_TYPE_DECIMAL: return typeof(decimal);
				case ColumnInfo.DATA_TYPE_DOUBLE: return typeof(double);
				case ColumnInfo.DATA_TYPE_SMALLINT: return typeof(short);
				case ColumnInfo.DATA_TYPE_INTEGER: return typeof(int);
				case ColumnInfo.DATA_TYPE_BIGINT: return typeof(long);
				case ColumnInfo.DATA_TYPE_FLOAT: return typeof(float);
				case ColumnInfo.DATA_TYPE_TIME: return typeof(TimeSpan);
				default: return typeof(string);
			}
		}

		public override object GetValue(int ordinal)
		{
			// Before the first Read, and after Read has returned false, there is no row.
			if (!hasRow) throw new InvalidOperationException("No current row.");
			object value = result.GetValue(ordinal, columns[ordinal].GetDataType());
			if (value == null) return DBNull.Value;
			// A DateTimeHelper from the provider is returned as the DateTime it converts to.
			if (value is DateTimeHelper) return ((DateTimeHelper)value).ToDateTime();
			return value;
		}

		public override int GetValues(object[] values)
		{
			// Fills the shorter of the array and the field list: a 3-slot array on a 5-column row
			// gets columns 0 to 2 and returns 3.
			int count = Math.Min(values.Length, FieldCount);
			for (int i = 0; i < count; i++) values[i] = GetValue(i);
			return count;
		}

		public override bool IsDBNull(int ordinal) { return GetValue(ordinal) == DBNull.Value; }
		public override object this[int ordinal] { get { return GetValue(ordinal); } }
		public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }

		public override bool GetBoolean(int ordinal) { return Convert.ToBoolean(GetValue(ordinal)); }
		public override byte GetByte(int ordinal) { return Convert.ToByte(GetValue(ordinal)); }
		public override char GetChar(int ordinal) { return Convert.ToChar(GetValue(ordinal)); }
		public override DateTime GetDateTime(int ordinal) { return Convert.ToDateTime(GetValue(ordinal)); }
		public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(GetValue(ordinal)); }
		public override double GetDouble(int ordinal) { return Convert.ToDouble(GetValue(ordinal)); }
		public override float GetFloat(int ordinal) { return Convert.ToSingle(GetValue(ordinal)); }
		public override Guid GetGuid(int ordinal) { return new Guid(GetString(ordinal)); }
		public override short GetInt16(int ordinal) { return Convert.ToInt16(GetValue(ordinal)); }
		public override int GetInt32(int ordinal) { return Convert.ToInt32(GetValue(ordinal)); }
		public override long GetInt64(int ordinal) { return Convert.ToInt64(GetValue(ordinal)); }
		public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal)); }

		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
		{
			byte[] data = (byte[])GetValue(ordinal);
			// A null buffer asks only for the total length.
			if (buffer == null) return data.Length;
			// Copies what remains from dataOffset, capped at length: with 10 bytes, offset 8 and
			// length 5, 2 are copied; an offset past the end gives a negative remainder, clamped
			// to 0.
			int count = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
			Array.Copy(data, dataOffset, buffer, bufferOffset, count);
			return count;
		}

		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
		{
			string data = GetString(ordinal);
			// Same length query and clamping as GetBytes, over the value's string form.
			if (buffer == null) return data.Length;
			int count = (int)Math.Max(0, Math.Min(length, data.Length - dataOffset));
			data.CopyTo((int)dataOffset, buffer, bufferOffset, count);
			return count;
		}

		/// <summary>
		/// DbEnumerator is told to close the reader at the end only when the command asked for
		/// CloseConnection.
		/// </summary>
		public override IEnumerator GetEnumerator() { return new DbEnumerator(this, (behavior & CommandBehavior.CloseConnection) != 0); }

		public override DataTable GetSchemaTable()
		{
			DataTable table = new DataTable("SchemaTable");
			table.Columns.Add(SchemaTableColumn.ColumnName, typeof(string));
			table.Columns.Add(SchemaTableColumn.ColumnOrdinal, typeof(int));
			table.Columns.Add(SchemaTableColumn.ColumnSize, typeof(int));
			table.Columns.Add(SchemaTableColumn.NumericPrecision, typeof(short));
			table.Columns.Add(SchemaTableColumn.NumericScale, typeof(short));
			table.Columns.Add(SchemaTableColumn.DataType, typeof(Type));
			table.Columns.Add(SchemaTableColumn.AllowDBNull, typeof(bool));
			table.Columns.Add(SchemaTableColumn.IsKey, typeof(bool));
			table.Columns.Add(SchemaTableColumn.BaseTableName, typeof(string));
			table.Columns.Add(SchemaTableColumn.BaseColumnName, typeof(string));
			// One row per cached column, in ordinal order; precision and scale are narrowed to
			// short to fit the column types declared above.
			for (int i = 0; i < columns.Length; i++)
			{
				ColumnInfo c = columns[i];
				table.Rows.Add(GetName(i), i, c.GetColumnSize(), (short)c.GetPrecision(), (short)c.GetScale(), GetFieldType(i), c.GetIsNullable(), c.GetIsKey(), c.GetTableName(), c.GetColumnName());
			}
			return table;
		}
	}
}

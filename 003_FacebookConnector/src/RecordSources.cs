using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;

#pragma warning disable
namespace FacebookConnector {
	/// <summary>
	/// Represent the Facebook IDataReader.
	/// </summary>
	internal sealed class ReaderRecordSource : CommandResult {
		IDataReader reader;
		List<ColumnInfo> metadata;
		bool eof = false;
		bool changeUnknownTypeValueToDbNull = true;
		CacheManager connection;
		DataTable schemaTable = new DataTable();
		internal ReaderRecordSource(CacheManager conn, IDataReader r) : this(conn, r, null) {
		}

		internal ReaderRecordSource(CacheManager conn, IDataReader r, DataTable schemaTable) {
			reader = r;
			connection = conn;
			if (schemaTable == null) {
				this.schemaTable = r.GetSchemaTable();
			}
			else {
				this.schemaTable = schemaTable;
			}
			metadata = GetMetadata(this.schemaTable);
		}

		/// <summary>
		/// Get Metadata information of the columns in the reader.
		/// </summary>
		private List<ColumnInfo> GetMetadata(DataTable schemaTable) {
			List<ColumnInfo> metadata;
			if (schemaTable == null) {
				metadata = new List<ColumnInfo>();
			}
			else {
				metadata = new List<ColumnInfo>();
				foreach (DataRow dr in schemaTable.Rows) {
					metadata.Add(processMetadata(dr));
				}
			}
			return metadata;
		}

		/// <summary>
		/// Get metadata information from DataRow.
		/// </summary>
		private ColumnInfo processMetadata(DataRow dr) {
			string name = (string)dr["ColumnName"];
			// A DBNull base table name becomes an empty string. ColumnName, ColumnOrdinal and
			// DataType are cast directly and must be present and non-null.
			string table = dr["BaseTableName"] == DBNull.Value ? "" : (string)dr["BaseTableName"];
			bool primaryKey = (dr["IsKey"] != DBNull.Value) && (bool)dr["IsKey"];
			int ordinal = (int)dr["ColumnOrdinal"];
			string dbtype = TypeMapper.l((Type)dr["DataType"]);
			// A missing IsReadOnly column means writable. The value is lowercased before parsing,
			// so "True" and "true" are treated alike.
			bool readonly_ = dr.Table.Columns.Contains("IsReadOnly") && BoolParser.s((dr["IsReadOnly"] + "").ToLowerInvariant());
			string schemaName = "";
			ColumnInfo metadata = ColumnMapper.r("EvdeFen", "Facebook", table, name, ordinal, dbtype, primaryKey, readonly_, schemaName);
			// IsExpression is stored as lowercase text, and defaults to "false" when the schema
			// has no such column.
			metadata.Fc("IsExpression", dr.Table.Columns.Contains("IsExpression") ? (dr["IsExpression"] + "").ToLowerInvariant() : "false");
			return metadata;
		}


		public override List<ColumnInfo> GetColumns() {
			return metadata;
		}

		public void SetConvertValues(bool b) {
			this.changeUnknownTypeValueToDbNull = b;
		}

		/// <summary>
		/// Returns the value at the specified column.
		/// </summary>
		/// <param name="ordinal">The column to return.</param>
		/// <returns>The value of the specified column.</returns>
		public override Object GetValue(int ordinal) {
			object value = reader.GetValue(ordinal); 
			// The ordinal indexes the metadata list, so it must fall inside the schema columns, or
			// an ArgumentOutOfRangeException is thrown.
			ColumnInfo metadata = this.metadata[ordinal];
			value = getData(value, metadata);
			return value;
		}
		/// <summary>
		/// Returns the value of the specified column as a Boolean. 
		/// </summary>
		/// <param name="ordinal">The column to return.</param>
		/// <returns>The value of the specified column as a Boolean.</returns>
		public object GetFlag(int ordinal) {
			object value = null;
			// Values from an ExpressionReader may hold marker strings, so they are mapped here
			// without type conversion. A value matching no marker is returned as read, and a null
			// value would throw on Equals.
			if (reader is ExpressionReader) {
				value = reader.GetValue(ordinal);
				if (value.Equals("1") || value.Equals("__1_true__") || value.Equals("true")) {
					value = true;
				} else if (value.Equals("0") || value.Equals("__0_false__") || value.Equals("false")) {
					value = false;
				}
			} else {
				value = GetValue(ordinal);
			}
			return value;
		}

		/// <summary>
		/// Converts a value read from the reader to the type given by the column metadata.
		/// </summary>
		/// <param name="value">Data which is to be converted to required type.</param>
		/// <param name="field">Metadata of the column that holds the data.</param>
		/// <returns>
		/// Returns object type with desired data.
		/// </returns>
		private object getData(object value, ColumnInfo field) {

			// DBNull is mapped to null before any marker or type handling, so callers never see
			// DBNull from this source, even with conversion turned off.
			if (value == DBNull.Value) {
				return null;
			}

			string sv = value as string;
			
			// The marker strings are turned into booleans before the conversion switch is checked,
			// so they become true or false even when SetConvertValues(false) was called.
			if (( sv != null && sv=="__0_false__")) {
				return false;
			}

			if (sv != null && sv == "__1_true__") {
				return true;
			}

			// With conversion off, any other value is returned exactly as the reader produced it.
			if (!changeUnknownTypeValueToDbNull) {
				return value;
			}

			if (value != null) {								
				string fieldType = field.FP("SystemDataType");

				// For boolean columns, only "true", "1" and "__1_true__" give true; every other
				// string, including "TRUE" or "yes", gives false. Non-string values go through
				// Convert.ToBoolean instead.
				if (Type.Equals(typeof(Boolean), TypeMapper.B(fieldType))) {
					if (sv != null) {
						if (sv == "true" || sv == "1" || sv == "__1_true__") {
							value = true;
						} else {
							value = false;
						}
					} else {
						value = Convert.ToBoolean(value);
					}
				} else {
					// Values that are not IConvertible are returned unchanged. Convert.ChangeType
					// throws when the value cannot be converted, for example the string "abc" into
					// Int32.
					if (value is IConvertible) {
						value = Convert.ChangeType(value, TypeMapper.B(fieldType));
					}
					return value;
				}
			}
			return value;
		}

		#region Methods from IDataReader

		/// <summary>
		/// Check whether the reader is positioned on a record.
		/// </summary>
		/// <returns>True if the last read returned a record, false otherwise.</returns>
		public override bool IsCurrent() {
			// This holds the result of the last Read, so it stays false until the first successful
			// Read and after the reader is exhausted.
			return eof;
		}

		/// <summary>
		/// Advance to next record.
		/// </summary>
		/// <returns>True if there is record, false otherwise.</returns>
		public override bool Read() {
			eof = reader.Read();
			return eof;
		}


		/// <summary>
		/// Close the underlying reader.
		/// </summary>
		public override void Close() {
			// The reader is closed before the connection is released back to the cache manager.
			reader.Close();
			connection.ReleaseConnection();
		}

		/// <summary>
		/// Check whether this reader has row or not.
		/// </summary>
		/// <returns>True if there is row, false otherwise.</returns>
		public override bool HasRows() {
			// Readers that are not a DbDataReader always report no rows.
			if (reader is DbDataReader) {
				return ((DbDataReader)reader).HasRows;
			}
			return false;
		}
		/// <summary>
		/// Get schema table.
		/// </summary>
		/// <returns>DataTable that contains schema info.</returns>
		public override DataTable GetSchemaTable() {
			return schemaTable ;
		}


		/// <summary>
		/// Returns count of the columns in this reader.
		/// </summary>
		/// <returns>Count of the columns in this reader.</returns>
		public override int GetFieldCount() {
			return metadata.Count;
		}


		#endregion
	}
	/// <summary>
	/// Default IDataReader delegator class.
	/// </summary>
	internal sealed class CallbackRecordSource : CommandResult {
		private CommandResult Central;
		private Action<CacheCommand> onReadRecord;
		private Action<bool> onReadCompleted, onClose;
		internal CallbackRecordSource(CommandResult inner, Action<CacheCommand> onReadRecord, Action<bool> onClose) {
			this.Central = inner;
			this.onReadRecord = onReadRecord;
			// One callback serves both for read failure, called with false, and for close, called
			// with true.
			this.onClose = this.onReadCompleted = onClose;
		}

		public override List<ColumnInfo> GetColumns() {
			return Central.GetColumns();
		}
		public override object GetValue(int ordinal) {
			return Central.GetValue(ordinal);
		}

		public override bool IsCurrent() {
			return Central.IsCurrent();
		}
		public override bool Read() {
			try {
				bool result = Central.Read();
				if (result) {
					if (onReadRecord != null) {
						// Central must be a CacheCommand when a record callback is set, or this
						// cast throws InvalidCastException.
						onReadRecord((CacheCommand)Central);
					}
				}
				return result;
			}
			catch (Exception ex) {
				if (onReadCompleted != null) {
					onReadCompleted(false);
				}
				// Rethrowing with "throw ex" resets the exception's stack trace to this point.
				throw ex;
			}
		}

		public override void Close() {
			// The close callback runs before the inner source is closed. If the callback throws,
			// the inner source stays open.
			if (onClose != null) {
				onClose(true);
			}
			Central.Close();
		}

		public override DataTable GetSchemaTable() {
			return Central.GetSchemaTable();
		}

		public override bool HasRows() {
			return Central.HasRows();
		}

		public override int GetFieldCount() {
			return Central.GetFieldCount();
		}
	}
	internal class NameValuePair {
		internal string Name;
		internal string Value;
	}
}
#pragma warning restore

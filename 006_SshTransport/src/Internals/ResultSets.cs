using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// A result made by the provider itself: rows of values by column name and a count of
	/// affected rows (what an INSERT, UPDATE or DELETE returns). GetMetadata gives the columns of
	/// the subclass (none here).
	/// </summary>
	internal class ResultSetBase : IResultSet
	{
		private readonly ParameterCollection<MetadataRow> rows;
		private readonly int rowsAffected;
		private int current = -1;

		public ResultSetBase(ParameterCollection<MetadataRow> rows, int rowsAffected)
		{
			this.rows = rows ?? new ParameterCollection<MetadataRow>();
			this.rowsAffected = rowsAffected;
		}

		protected virtual ColumnInfo[] GetColumns() { return new ColumnInfo[0]; }

		public bool Previous() { if (current <= 0) return false; current--; return true; }
		public bool Next() { if (current + 1 >= rows.Count) { current = rows.Count; return false; } current++; return true; }
		public bool Absolute(int row) { if (row < 0 || row >= rows.Count) return false; current = row; return true; }
		public void Close() { current = rows.Count; }
		public ColumnInfo[] GetMetadata() { return GetColumns(); }
		public int GetColumnCount() { return GetColumns().Length; }
		public int GetRowsAffected() { return rowsAffected; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }

		public object GetValue(int colIndex)
		{
			ColumnInfo[] columns = GetColumns();
			return ToColumnType(rows[current].Value(columns[colIndex].GetColumnName()), columns[colIndex]);
		}

		public object GetValue(int colIndex, int dataType) { return GetValue(colIndex); }

		/// <summary>A value as its column gives it (the provider's rows hold them as they are).</summary>
		protected virtual object ToColumnType(object value, ColumnInfo column) { return value; }
	}

	/// <summary>
	/// Columns of one kind: GetCount counts them, GetAt gives one, HasValueAt tells whether one is set.
	/// </summary>
	internal class TypedColumnSource<T> : List<T> where T : class
	{
		public TypedColumnSource() { }
		public TypedColumnSource(T[] items) { if (items != null) AddRange(items); }

		public int GetCount() { return Count; }
		public T GetAt(int index) { return this[index]; }
		public bool HasValueAt(int index) { return this[index] != null; }
	}

	/// <summary>
	/// The columns of a table or result.
	/// </summary>
	internal class ColumnInfoSet : TypedColumnSource<ColumnInfo>, ColumnFilter
	{
		public ColumnInfoSet() { }
		public ColumnInfoSet(ColumnInfo[] columns) : base(columns) { }

		public string GetColumnName(int index) { return this[index].GetColumnName(); }

		/// <summary>The place of a column by name (any case), -1 when there is none.</summary>
		public int IndexOfColumn(string name, string table) { return FindIndex(delegate(ColumnInfo c) { return PathHelpers.EqualsIgnoreCase(c.GetColumnName(), name); }); }

		/// <summary>Keeps the columns whose field (SchemaName, TableName, ColumnName) matches the LIKE pattern.</summary>
		public void FilterLike(int kind, string pattern, string field) { LikeFilter.Apply(this, pattern, delegate(ColumnInfo c) { return field == "SchemaName" ? c.GetSchemaName() : field == "TableName" ? c.GetTableName() : c.GetColumnName(); }); }

		/// <summary>Whether the column at the index is a key column (sys_tablecolumns with IsKey).</summary>
		bool ColumnFilter.m(int index) { return this[index].GetIsKey(); }
	}

	/// <summary>
	/// One statement of a batch with its parameter sets, the packets
	/// that run them and, per set, the rows it touched and its error, recorded by AddResult as
	/// the replies come in.
	/// </summary>
	internal sealed class ResponseReader
	{
		private readonly QueryContext statement;
		private readonly SqlParser parser;
		private readonly List<QueryParameterCollection> parameterSets = new List<QueryParameterCollection>();
		private readonly List<int> counts = new List<int>();
		private readonly List<Exception> errors = new List<Exception>();
		private readonly MemoryBinaryWriter packets = new MemoryBinaryWriter();

		public ResponseReader(QueryContext statement, SqlParser parser)
		{
			this.statement = statement;
			this.parser = parser;
		}

		public SqlParser GetParser() { return parser; }
		public QueryContext GetStatement() { return statement; }
		public void AddParameterSet(QueryParameterCollection parameters) { parameterSets.Add(parameters); }
		public int GetParameterSetCount() { return parameterSets.Count; }
		public QueryParameterCollection Get(int index) { return parameterSets[index]; }
		public BinaryWriterBase GetPackets() { return packets; }

		public void AddResult(int updateCount, Exception error)
		{
			counts.Add(updateCount);
			errors.Add(error);
		}

		public int GetUpdateCount(int index) { return index < counts.Count ? counts[index] : 0; }
		public Exception GetError(int index) { return index < errors.Count ? errors[index] : null; }
	}
}

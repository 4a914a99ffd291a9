using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The base of the result sets the provider builds over a statement (PagedResultSetWrapper; the
	/// data connection keeps its active one to close it): the statement (S), the connection it runs
	/// on (c), and the columns, by default the statement's select list as resolved.
	/// </summary>
	internal abstract class BaseResultSet : IResultSet
	{
		protected internal SqlStatement S;
		protected internal ConnectionBase c;
		private ColumnInfo[] metadata;

		protected BaseResultSet(SqlStatement statement, ConnectionBase connection, ColumnInfo[] metadata)
		{
			S = statement;
			c = connection;
			this.metadata = metadata;
		}

		public abstract bool Previous();
		public abstract bool Next();
		public abstract bool Absolute(int row);
		public abstract void Close();
		public abstract object GetValue(int colIndex);

		/// <summary>The value converted to the data type asked for.</summary>
		public abstract object GetTypedValue(int colIndex, int dataType);

		public object GetValue(int colIndex, int dataType)
		{
			return GetTypedValue(colIndex, dataType);
		}

		/// <summary>The columns given at construction, else those of the statement's select list.</summary>
		public virtual ColumnInfo[] GetMetadata()
		{
			if (metadata == null && S != null)
			{
				SqlCollection<SqlColumn> columns = S.GetColumns();
				ColumnInfo[] infos = new ColumnInfo[columns.Size()];
				for (int i = 0; i < infos.Length; i++)
				{
					SqlColumnMeta meta = columns.Get(i).GetMetadata();
					infos[i] = meta == null ? null : meta.GetInfo();
				}
				metadata = infos;
			}
			return metadata;
		}

		public virtual int GetColumnCount()
		{
			ColumnInfo[] columns = GetMetadata();
			return columns == null ? 0 : columns.Length;
		}

		/// <summary>-1: the rows of a query, not a count of changed rows.</summary>
		public virtual int GetRowsAffected()
		{
			return -1;
		}

		public abstract void AddNextPageWatcher(INextPageWatcher watcher);

		/// <summary>The index of the current row; -1 before the first move.</summary>
		public abstract int GetCurrentRow();

		/// <summary>The number of rows when known, else -1.</summary>
		public virtual int GetRowCount()
		{
			return -1;
		}

		/// <summary>The result set this one reads from, when it is one of these.</summary>
		public virtual BaseResultSet GetParent()
		{
			return null;
		}
	}
}

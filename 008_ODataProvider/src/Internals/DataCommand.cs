using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The operation of a write statement (UPDATE, and the base of DELETE, UPSERT and INSERT): the
	/// statement runs through the data access chain (UR, Execute) and its count of changed rows is
	/// the result. A write fed by a SELECT (Av) names the table it reads (GetSourceTable); the SQL
	/// texts of the bulk form (GetPreambleSql, Uy, AC) are made by the statement kinds that have one.
	/// </summary>
	internal class DataCommand : StatementExecutor
	{
		/// <summary>Compile: writes need a connection that is not read-only.</summary>
		protected internal override void ValidateProvider()
		{
			base.ValidateProvider();
		}

		protected internal override void EM()
		{
			Z();
			if (ER())
			{
				E = Jv();
			}
		}

		/// <summary>Whether the rows come from a SELECT on another table.</summary>
		protected internal bool ER()
		{
			return Av() && GetSourceTable() == null;
		}

		/// <summary>The table the statement writes.</summary>
		protected internal SqlTable Jv()
		{
			SqlStatement statement = t == null ? null : t.GetStatement();
			return statement == null ? E : statement.GetTable();
		}

		protected internal override IResultSet EB()
		{
			return new ResultSetOperation(UR(null, t.GetStatement()));
		}

		/// <summary>Execute: runs the statement and gives the count of rows it changed.</summary>
		protected internal virtual int UR(IDataMetadata metadata, SqlStatement statement)
		{
			IResultSet result = h().ExecuteQuery(new SQLQuery(t, H, null, null), w, Q);
			try
			{
				return result == null ? 0 : result.GetRowsAffected();
			}
			finally
			{
				if (result != null) result.Close();
			}
		}

		/// <summary>HandleSelectInUpdateOrDelete: whether an UPDATE takes its rows from a SELECT.</summary>
		protected internal virtual bool Av()
		{
			return t != null && t.GetUpdate() != null && t.GetUpdate().GetSelect() != null;
		}

		/// <summary>GetSelectTable: the table the SELECT of the statement reads.</summary>
		protected internal virtual SqlTable GetSourceTable()
		{
			return Av() ? t.GetUpdate().GetSelect().GetTable() : null;
		}

		/// <summary>GetInsertStatement: the text that fills the temporary table of a bulk write; none here.</summary>
		protected internal virtual string GetPreambleSql(SqlCollection<SqlColumn> columns) { return null; }

		/// <summary>GetSelectStatement: the bulk form's statement over the temporary table; none here.</summary>
		protected internal virtual string Uy(SqlCollection<SqlColumn> columns, ColumnInfo[] columnInfos) { return null; }

		/// <summary>GetUpdateStatement: the bulk form's write statement; none here.</summary>
		protected internal virtual string AC(SqlCollection<SqlColumn> columns) { return null; }

		/// <summary>UseBulkOperation: whether the statement's BULK_* keyword asks for the bulk form.</summary>
		protected internal virtual bool AS()
		{
			return StringHelper.ContainsIgnoreCase(azl.GetBatchKeywords(t.GetStatement()), "BULK_UPDATE") && !StringHelper.EqualsIgnoreCase("General", azl.GetDbOptionString(DbOptions.BatchOperationMode));
		}
	}

	/// <summary>The INSERT operation: the row goes through the data access chain.</summary>
	internal sealed class InsertCommand : DataCommand
	{
		protected internal override bool Av()
		{
			return t != null && t.GetInsert() != null && t.GetInsert().GetSelect() != null;
		}

		protected internal override SqlTable GetSourceTable()
		{
			return Av() ? t.GetInsert().GetSelect().GetTable() : null;
		}

		protected internal override bool AS()
		{
			return StringHelper.ContainsIgnoreCase(azl.GetBatchKeywords(t.GetStatement()), "BULK_INSERT") && !StringHelper.EqualsIgnoreCase("General", azl.GetDbOptionString(DbOptions.BatchOperationMode));
		}
	}

	/// <summary>The result of a statement that gives no rows: only its count of changed rows.</summary>
	internal class ResultSetOperation : IResultSet
	{
		private readonly int rowsAffected;

		public ResultSetOperation(int rowsAffected) { this.rowsAffected = rowsAffected; }

		public bool Previous() { return false; }
		public bool Next() { return false; }
		public bool Absolute(int row) { return false; }
		public void Close() { }
		public ColumnInfo[] GetMetadata() { return new ColumnInfo[0]; }
		public object GetValue(int colIndex) { throw new IndexOutOfRangeException(); }
		public object GetValue(int colIndex, int dataType) { throw new IndexOutOfRangeException(); }
		public int GetColumnCount() { return 0; }
		public int GetRowsAffected() { return rowsAffected; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
	}
}

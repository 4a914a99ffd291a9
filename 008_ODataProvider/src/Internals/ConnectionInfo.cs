using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// The temporary tables of one connection (SharePointConnection2.GetConnectionHelper): named
	/// tables of columns and rows held in memory, among them LastResultInfo, the result of the last
	/// insert, update or delete (ids, Success, ErrorMessage), and the batch status entries under
	/// <see cref="E"/>. Names ignore case.
	/// </summary>
	internal class ConnectionInfo
	{
		/// <summary>The table the batch operations write one status entry a statement into.</summary>
		public static readonly string E = "LastBatchInfo";

		private sealed class Table
		{
			public EvdeFen.Sql.ColumnInfo[] Columns = new EvdeFen.Sql.ColumnInfo[0];
			public List<BuilderState> Rows = new List<BuilderState>();
		}

		private readonly Dictionary<string, Table> tables = new Dictionary<string, Table>(StringComparer.OrdinalIgnoreCase);

		/// <summary>The tables of the connection, none at first.</summary>
		public ConnectionInfo(ConnectionBase connection)
		{
		}

		private Table Get(string name)
		{
			Table table;
			if (!this.tables.TryGetValue(name, out table))
			{
				throw new Exception("The temporary table [" + name + "] does not exist.");
			}
			return table;
		}

		/// <summary>Whether a table of the name exists.</summary>
		public bool P(string name) { return this.tables.ContainsKey(name); }

		/// <summary>Whether a table of the name exists.</summary>
		public bool F(string name) { return this.P(name); }

		/// <summary>Creates the tables every connection holds (LastResultInfo and the batch status), where absent.</summary>
		public void l()
		{
			if (!this.P("LastResultInfo")) this.tables["LastResultInfo"] = new Table();
			if (!this.P(E)) this.tables[E] = new Table();
		}

		/// <summary>Creates LastResultInfo anew with the columns, without rows.</summary>
		public void q(EvdeFen.Sql.ColumnInfo[] columns)
		{
			Table table = new Table();
			table.Columns = columns ?? new EvdeFen.Sql.ColumnInfo[0];
			this.tables["LastResultInfo"] = table;
		}

		/// <summary>Drops the table, where it exists.</summary>
		public void d(string name) { this.tables.Remove(name); }

		/// <summary>Removes every row of the table.</summary>
		public void h(string name) { this.Get(name).Rows.Clear(); }

		/// <summary>Adds the row to the table.</summary>
		public void b(string name, BuilderState row) { this.Get(name).Rows.Add(row); }

		/// <summary>Adds a row of the values in order: each under the table's column at its position, or under its position where the table has no such column.</summary>
		public void F(string name, EventQueue entry)
		{
			Table table = this.Get(name);
			BuilderState row = new BuilderState();
			for (int i = 0; i < entry.Count; i++)
			{
				string column = i < table.Columns.Length ? table.Columns[i].GetColumnName() : i.ToString();
				row.PutValue(column, entry[i] == null ? null : entry[i].ToString());
			}
			table.Rows.Add(row);
		}

		/// <summary>The rows of the table.</summary>
		public BuilderState[] i(string name) { return this.Get(name).Rows.ToArray(); }

		/// <summary>The table as a result: its columns and rows.</summary>
		public EvdeFen.Sql.IResultSet W(string name)
		{
			Table table = this.Get(name);
			return new RowsResultSet(table.Columns, table.Rows.ToArray());
		}
	}
}

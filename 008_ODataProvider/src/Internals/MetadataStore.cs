using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The rows a connection keeps in memory for its cached selects: a row list per table name and a
	/// default list for rows of no table. The connection makes one on first use and clears it on reset.
	/// </summary>
	internal sealed class MetadataStore
	{
		private readonly ConnectionBase connection;
		private readonly Dictionary<string, ValueList<BuilderState>> tables = new Dictionary<string, ValueList<BuilderState>>(StringComparer.OrdinalIgnoreCase);
		private readonly ValueList<BuilderState> rows = new ValueList<BuilderState>();

		public MetadataStore(ConnectionBase connection)
		{
			this.connection = connection;
		}

		/// <summary>The rows of the table (an empty list when none are kept).</summary>
		public ValueList<BuilderState> G(string table)
		{
			ValueList<BuilderState> list;
			lock (this) return table != null && this.tables.TryGetValue(table, out list) ? list : new ValueList<BuilderState>();
		}

		/// <summary>The default row list.</summary>
		public ValueList<BuilderState> W()
		{
			return this.rows;
		}

		/// <summary>Every row kept: the default list, then each table's.</summary>
		public ValueList<BuilderState> G()
		{
			lock (this)
			{
				ValueList<BuilderState> all = new ValueList<BuilderState>(this.rows);
				foreach (ValueList<BuilderState> list in this.tables.Values) all.AddRange(list);
				return all;
			}
		}

		private SqlTable table;
		private string batchId;
		private SqlParser statement;

		/// <summary>Keeps the rows of the last statement that changed data, with its table, batch id and parsed text.</summary>
		public void Set(SqlTable table, string batchId, SqlParser statement, ValueList<BuilderState> changed)
		{
			lock (this)
			{
				this.table = table;
				this.batchId = batchId;
				this.statement = statement;
				this.rows.Clear();
				if (changed != null) this.rows.AddRange(changed);
			}
		}

		/// <summary>The table of the last statement kept.</summary>
		public SqlTable q() { return this.table; }

		/// <summary>The batch id of the last statement kept.</summary>
		public string u() { return this.batchId; }

		/// <summary>The parsed text of the last statement kept.</summary>
		public SqlParser h() { return this.statement; }

		/// <summary>Drops every row kept.</summary>
		public void nn()
		{
			lock (this)
			{
				this.tables.Clear();
				this.rows.Clear();
				this.table = null;
				this.batchId = null;
				this.statement = null;
			}
		}
	}
}

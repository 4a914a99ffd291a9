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

		/// <summary>Drops every row kept.</summary>
		public void nn()
		{
			lock (this)
			{
				this.tables.Clear();
				this.rows.Clear();
			}
		}
	}
}

using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>The columns of a table (the engine's ColumnInfo), found by name or alias, case ignored.</summary>
	internal sealed class ColumnResolver
	{
		private List<ColumnInfo> columns = new List<ColumnInfo>();

		public ColumnResolver() { }

		public ColumnResolver(ColumnInfo[] columns) { if (columns != null) this.columns.AddRange(columns); }

		/// <summary>Adds a column.</summary>
		public void Add(ColumnInfo column) { this.columns.Add(column); }

		/// <summary>The number of columns.</summary>
		public int e() { return this.columns.Count; }

		/// <summary>The column at the index.</summary>
		public ColumnInfo Cy(int index) { return this.columns[index]; }

		/// <summary>The index of the column with the name or alias, -1 when there is none.</summary>
		public int W(string name, string alias)
		{
			for (int i = 0; i < this.columns.Count; i++)
			{
				ColumnInfo column = this.columns[i];
				if (string.Equals(column.GetColumnName(), name, StringComparison.OrdinalIgnoreCase)
					|| (!string.IsNullOrEmpty(alias) && string.Equals(column.GetColumnAlias(), alias, StringComparison.OrdinalIgnoreCase)))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>The column with the name, or null.</summary>
		public ColumnInfo h(string name)
		{
			int index = this.W(name, name);
			return index < 0 ? null : this.columns[index];
		}
	}
}

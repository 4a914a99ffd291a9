using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>The columns of a table (the engine's ColumnInfo), found by name or alias, case ignored.</summary>
	internal sealed class ColumnResolver : ObjectListBase<ColumnInfo>
	{
		public ColumnResolver() : base(null) { }

		public ColumnResolver(ColumnInfo[] columns) : base(columns) { }

		/// <summary>The column at the index.</summary>
		public ColumnInfo Cy(int index) { return this.g[index]; }

		/// <summary>The column at the index.</summary>
		public ColumnInfo e(int index) { return this.h(index); }

		/// <summary>The columns as an array.</summary>
		public ColumnInfo[] W() { return this.g.O(); }

		/// <summary>The index of the column with the name or alias, -1 when there is none.</summary>
		public int W(string name, string alias)
		{
			for (int i = 0; i < this.g.Count; i++)
			{
				ColumnInfo column = this.g[i];
				if (string.Equals(column.GetColumnName(), name, StringComparison.OrdinalIgnoreCase)
					|| (!string.IsNullOrEmpty(alias) && string.Equals(column.GetColumnAlias(), alias, StringComparison.OrdinalIgnoreCase)))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>The index of the column of the table alias (any table when null) with the name or alias, -1 when there is none.</summary>
		public int FindColumnIndex(string tableAlias, string name, string alias)
		{
			for (int i = 0; i < this.g.Count; i++)
			{
				ColumnInfo column = this.g[i];
				if (!string.IsNullOrEmpty(tableAlias) && !string.Equals(column.GetTableAlias() ?? column.GetTableName(), tableAlias, StringComparison.OrdinalIgnoreCase)) continue;
				if (string.Equals(column.GetColumnName(), name, StringComparison.OrdinalIgnoreCase)
					|| (!string.IsNullOrEmpty(alias) && string.Equals(column.GetColumnAlias(), alias, StringComparison.OrdinalIgnoreCase)))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>Whether the table alias (any table when null) has a column of the name.</summary>
		/// <summary>The index of the column by table alias, name and alias (FindColumnIndex under its caller's name).</summary>
		public int j(string tableAlias, string name, string alias) { return this.FindColumnIndex(tableAlias, name, alias); }

		public bool HasColumn(string tableAlias, string name) { return this.FindColumnIndex(tableAlias, name, null) >= 0; }

		/// <summary>An extra property of the column of the name (internalcolumnname, ...), or null.</summary>
		public string GetColumnProperty(string name, string property)
		{
			ColumnInfo column = this.h(name);
			return column == null ? null : column.GetExtraInfo(property);
		}

		/// <summary>Whether a column has the name or alias.</summary>
		public bool b(string name, string alias) { return this.W(name, alias) >= 0; }

		/// <summary>The column with the name or alias, or null.</summary>
		public ColumnInfo X(string name, string alias)
		{
			int index = this.W(name, alias);
			return index < 0 ? null : this.g[index];
		}

		/// <summary>The column with the name, or null.</summary>
		public ColumnInfo h(string name)
		{
			int index = this.W(name, name);
			return index < 0 ? null : this.g[index];
		}

		/// <summary>
		/// The columns of the table without its hidden (pseudo) columns, but those the PseudoColumns
		/// setting names: a comma-separated list of "Table.Column" or "Column" entries, "*" for all.
		/// </summary>
		public ColumnResolver l(string tableName, bool includeAll, string pseudoColumns)
		{
			ColumnResolver result = new ColumnResolver();
			string[] named = StringHelper.Split(pseudoColumns, true, ",", true);
			foreach (ColumnInfo column in this.g)
			{
				bool keep = includeAll || !column.GetIsHidden();
				for (int i = 0; !keep && i < named.Length; i++)
				{
					keep = named[i] == "*" || StringHelper.EqualsIgnoreCase(named[i], column.GetColumnName()) || StringHelper.EqualsIgnoreCase(named[i], tableName + "." + column.GetColumnName());
				}
				if (keep) result.Add(column);
			}
			return result;
		}

		protected internal override string GetKey(ColumnInfo item) { return item.GetColumnName(); }

		protected internal override string GetFieldValue(ColumnInfo item, string propertyName)
		{
			if (StringHelper.EqualsIgnoreCase(propertyName, "CatalogName")) return item.GetCatalogName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "SchemaName")) return item.GetSchemaName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "TableName")) return item.GetTableName();
			return item.GetColumnName();
		}

		/// <summary>In context 1001 only the hidden flag decides: hidden columns are left out.</summary>
		protected internal override bool IsVisible(ColumnInfo item, int context, string pattern, string propertyName)
		{
			if (context == 1001) return !item.GetIsHidden();
			return this.n(item, context, pattern, propertyName);
		}
	}
}

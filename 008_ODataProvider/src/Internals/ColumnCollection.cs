using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A list of columns keyed by column name (the metadata tables' column lists and the columns a
	/// listing gives, such as the data connection's primary keys), filtered in place by name
	/// patterns.
	/// </summary>
	internal class ColumnCollection : ObjectListBase<ColumnInfo>
	{
		public ColumnCollection() : base(null) { }

		public ColumnCollection(ColumnInfo[] columns) : base(columns) { }

		/// <summary>The column at the index.</summary>
		public ColumnInfo e(int index) { return this.h(index); }

		/// <summary>The name of the column at the index.</summary>
		public string i(int index) { return this.h(index).GetColumnName(); }

		/// <summary>The index of the column of that name (by the property when given), -1 when none.</summary>
		public int W(string name, string propertyName) { return this.FindIndex(propertyName, name); }

		/// <summary>The columns as an array.</summary>
		public ColumnInfo[] W() { return this.g.ToArray(); }

		protected internal override string GetKey(ColumnInfo item) { return item.GetColumnName(); }

		protected internal override string GetFieldValue(ColumnInfo item, string propertyName)
		{
			if (StringHelper.EqualsIgnoreCase(propertyName, "CatalogName")) return item.GetCatalogName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "SchemaName")) return item.GetSchemaName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "TableName") || StringHelper.EqualsIgnoreCase(propertyName, "ProcedureName")) return item.GetTableName();
			return item.GetColumnName();
		}
	}
}

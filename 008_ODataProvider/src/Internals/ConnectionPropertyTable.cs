using System;
using System.Collections.Generic;
using System.Linq;

namespace ODataProvider
{
	/// <summary>
	/// The connection-option table that sys_connection_props lists: built from one flat array of
	/// records of eleven entries each (ConnectionProperties.GetPropertyMetadata), one row a record,
	/// named by the columns in <see cref="r"/>; more rows can be added (the session properties).
	/// </summary>
	internal class ConnectionPropertyTable
	{
		/// <summary>The column names of a record, in the order of its entries.</summary>
		public static readonly string[] r = new string[] { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };

		private ValueList<BuilderState> rows = new ValueList<BuilderState>();

		public ConnectionPropertyTable(string[] records)
		{
			for (int i = 0; i + r.Length <= records.Length; i += r.Length)
			{
				string[] values = new string[r.Length];
				Array.Copy(records, i, values, 0, r.Length);
				this.e(values, r);
			}
		}

		/// <summary>The number of rows.</summary>
		public int e() { return this.rows.Count; }

		/// <summary>The row at the index.</summary>
		public BuilderState h(int index) { return this.rows[index]; }

		/// <summary>Adds a row: each value under the column name at its position.</summary>
		public void e(string[] values, string[] columns)
		{
			BuilderState row = new BuilderState();
			for (int i = 0; i < columns.Length && i < values.Length; i++)
			{
				row.PutValue(columns[i], values[i]);
			}
			this.rows.Add(row);
		}

		/// <summary>Puts the rows in order of their names (added rows among the others), case ignored.</summary>
		public void G()
		{
			List<BuilderState> ordered = this.rows.OrderBy(row => row.GetValue("Name") ?? "", StringComparer.OrdinalIgnoreCase).ToList();
			this.rows = new ValueList<BuilderState>(ordered);
		}

		/// <summary>The rows.</summary>
		public ValueList<BuilderState> h() { return this.rows; }
	}
}

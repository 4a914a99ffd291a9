using System;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The connection settings as rows (sys_connection_props), made from a flat array of 11
	/// strings a setting: Name, ShortDescription, Type, Values, Default, Category, Required, Value,
	/// IsSessionProperty, IsSensitive and PropertyName (the connection-string key).
	/// </summary>
	internal class PropertyDescriptorTable {
		/// <summary>The mode of x that adds a row at the end.</summary>
		public const int v = 0;

		private static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };
		private readonly SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();

		public PropertyDescriptorTable(string[] values) {
			for (int i = 0; i + Columns.Length <= values.Length; i += Columns.Length) {
				string[] record = new string[Columns.Length];
				Array.Copy(values, i, record, 0, Columns.Length);
				x(record, v);
			}
		}

		/// <summary>Adds a row of 11 values.</summary>
		public void x(string[] values, int mode) {
			HttpHeaderSet row = new HttpHeaderSet();
			for (int i = 0; i < Columns.Length && i < values.Length; i++) row.setValue(Columns[i], values[i]);
			rows.Add(row);
		}

		public int g() { return rows.Count; }
		public HttpHeaderSet f(int index) { return rows[index]; }
		public SimpleList<HttpHeaderSet> f() { return rows; }

		/// <summary>Orders the rows by their connection-string key.</summary>
		public void Q() {
			rows.Sort((a, b) => string.Compare(a.getValue("PropertyName"), b.getValue("PropertyName"), StringComparison.OrdinalIgnoreCase));
		}
	}
}

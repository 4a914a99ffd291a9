using System;
using System.Collections.Generic;

namespace GoogleSheets {
	/// <summary>
	/// The connection properties as rows of sys_connection_props: each property is 11 entries of
	/// the flat list ProviderSettings.GetPropertyMetadata builds (name, description, type, values,
	/// default, category, required, value, session flag, sensitive flag, property name); AddRow
	/// appends a session property in the same order.
	/// </summary>
	internal sealed class PropertyMetadataSet {
		public const int DefaultFlags = 0;
		private static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };
		private readonly List<Item> rows = new List<Item>();
		private bool complete;

		public PropertyMetadataSet(string[] metadata) {
			for (int i = 0; i + Columns.Length <= metadata.Length; i += Columns.Length) {
				string[] entries = new string[Columns.Length];
				Array.Copy(metadata, i, entries, 0, Columns.Length);
				AddRow(entries, DefaultFlags);
			}
			complete = false;
		}

		public void AddRow(string[] entries, int flags) {
			if (complete) throw new InvalidOperationException("The property set is complete.");
			Item row = new Item();
			for (int i = 0; i < Columns.Length; i++) row.AddEntry(Columns[i], i < entries.Length ? entries[i] : null);
			rows.Add(row);
		}

		/// <summary>Ends the adding of rows.</summary>
		public void Complete() { complete = true; }

		public int Count() { return rows.Count; }
		public Item GetRow(int index) { return rows[index]; }
		public ExpressionList<Item> GetRows() { return new List<Item>(rows); }
	}
}

using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// The list of text and integer values that the clients keep per result row (list ids, titles,
	/// item counts, view names).
	/// </summary>
	internal sealed class StringList
	{
		private List<object> items = new List<object>();

		/// <summary>Empties the list.</summary>
		public void b() { this.items.Clear(); }

		/// <summary>The number of entries.</summary>
		public int G() { return this.items.Count; }

		/// <summary>Sets the entry at the index.</summary>
		public void b(int index, string value) { this.items[index] = value; }

		/// <summary>Adds a text entry.</summary>
		public void d(string value) { this.items.Add(value); }

		/// <summary>Adds an integer entry.</summary>
		public void e(int value) { this.items.Add(value); }

		/// <summary>The entry at the index as text.</summary>
		public string K(int index)
		{
			object value = this.items[index];
			return value == null ? null : value.ToString();
		}

		/// <summary>The entry at the index as an integer.</summary>
		public int P(int index)
		{
			object value = this.items[index];
			if (value is int) return (int)value;
			int result;
			return int.TryParse(value as string, out result) ? result : 0;
		}

		/// <summary>Sets the number of entries: cuts the list or fills it with empty entries.</summary>
		public void V(int count)
		{
			if (count < this.items.Count) this.items.RemoveRange(count, this.items.Count - count);
			while (this.items.Count < count) this.items.Add(null);
		}
	}
}

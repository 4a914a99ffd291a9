using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// The growable list of objects the clients and parsers keep (MIME parts and headers, result
	/// entries, open XML elements as a stack).
	/// </summary>
	internal sealed class ObjectList2 : List<object>
	{
		public ObjectList2() { }

		public ObjectList2(int capacity) : base(capacity) { }

		/// <summary>The number of entries.</summary>
		public int a() { return this.Count; }

		/// <summary>The number of entries.</summary>
		public int F() { return this.Count; }

		/// <summary>The number of entries.</summary>
		public int h() { return this.Count; }

		/// <summary>The entry at the index.</summary>
		public object l(int index) { return this[index]; }

		/// <summary>The entry at the index.</summary>
		public object O(int index) { return this[index]; }

		/// <summary>The entry at the index.</summary>
		public object N(int index) { return this[index]; }

		/// <summary>The entry at the index.</summary>
		public object vS(int index) { return this[index]; }

		/// <summary>The last entry added, or null.</summary>
		public object Y() { return this.Count == 0 ? null : this[this.Count - 1]; }

		/// <summary>Pushes an entry on the end.</summary>
		public void V(object value) { this.Add(value); }

		/// <summary>Whether the list is empty.</summary>
		public bool V() { return this.Count == 0; }

		/// <summary>Removes the entry at the index.</summary>
		public void c(int index) { this.RemoveAt(index); }

		/// <summary>Sets the number of entries: cuts the list or fills it with nulls.</summary>
		/// <summary>Inserts the value at the index.</summary>
		public void h(object value, int index) { this.Insert(index, value); }

		public void h(int count)
		{
			if (count < this.Count) this.RemoveRange(count, this.Count - count);
			while (this.Count < count) this.Add(null);
		}
	}
}

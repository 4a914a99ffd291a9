using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>The growable list the part's readers and builders keep (indexes, names, entries).</summary>
	internal class ItemCollection<T> : List<T>
	{
		public ItemCollection() { }

		public ItemCollection(IEnumerable<T> items) : base(items) { }

		public ItemCollection(int capacity) : base(capacity) { }

		/// <summary>The number of entries.</summary>
		public int r() { return this.Count; }

		/// <summary>The entry at the index.</summary>
		public T K(int index) { return this[index]; }

		/// <summary>The entry at the index.</summary>
		public T Get(int index) { return this[index]; }

		/// <summary>Removes the entry at the index.</summary>
		public void q(int index) { this.RemoveAt(index); }

		/// <summary>Removes the item at the index.</summary>
		public void s(int index) { this.RemoveAt(index); }

		/// <summary>Removes the item.</summary>
		public bool F(T item) { return this.Remove(item); }

		/// <summary>The item at the index.</summary>
		public T h(int index) { return this[index]; }

		/// <summary>Inserts the item at the index.</summary>
		public void r(T item, int index) { this.Insert(index, item); }

		/// <summary>Sorts by a comparer of items (the metadata entries compare themselves so).</summary>
		public void Sort(System.Collections.IComparer comparer) { base.Sort((x, y) => comparer.Compare(x, y)); }

		/// <summary>The last entry, or the default when empty.</summary>
		public T s() { return this.Count == 0 ? default(T) : this[this.Count - 1]; }
	}
}

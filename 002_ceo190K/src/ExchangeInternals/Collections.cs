using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace ceo190K {
	/// <summary>
	/// The part's list: a List with the short members its callers use (Get reads an entry, Size counts).
	/// </summary>
	internal class SimpleList<T> : List<T> {
		public SimpleList() { }
		public SimpleList(IEnumerable<T> items) : base(items) { }
		public T Get(int index) { return this[index]; }
		public int Size() { return Count; }
		/// <summary>The engine's list (as the data connection lists its property names) as the part's.</summary>
		public static implicit operator SimpleList<T>(ODataProvider.ValueList<T> items) {
			return items == null ? null : new SimpleList<T>(items);
		}
		/// <summary>The entries as an array of the given element type.</summary>
		public T[] ToArray(Type elementType) { return ToArray(); }
		/// <summary>A cursor over a copy of the entries (MoveNext, get_Current).</summary>
		public Cursor GetCursor() { return new Cursor(ToArray()); }

		internal sealed class Cursor : ICursor<T>, IDisposable {
			private readonly T[] items;
			private int index = -1;

			public Cursor(T[] items) { this.items = items; }
			public bool MoveNext() { return ++index < items.Length; }
			public T get_Current() { return items[index]; }
			T ICursor<T>.Current { get { return items[index]; } }
			public void Dispose() { }
		}
	}

	/// <summary>
	/// The part's untyped list over an ArrayList: Size counts, Get reads an entry.
	/// </summary>
	internal class ObjectList : ArrayList {
		public ObjectList() { }
		public ObjectList(ICollection items) : base(items) { }
		public ObjectList(int capacity) : base(capacity) { }
		public int Size() { return Count; }
		public object Get(int index) { return this[index]; }
		/// <summary>The last entry.</summary>
		public object Last() { return Count == 0 ? null : this[Count - 1]; }
		/// <summary>Sets the entry at a place.</summary>
		public void Set(object value, int index) { this[index] = value; }
	}

	/// <summary>
	/// The part's typed map over a Hashtable (Put puts, Get gets, Take removes a key and returns its value).
	/// </summary>
	internal class TypedHashtable<TKey, TValue> : Hashtable {
		public TValue Get(TKey key) {
			object value = base[key];
			return value == null ? default(TValue) : (TValue)value;
		}
		/// <summary>Removes a key and returns the value it had.</summary>
		public TValue Take(TKey key) {
			TValue value = Get(key);
			base.Remove(key);
			return value;
		}
		/// <summary>The count of entries.</summary>
		public int Size() { return Count; }
		/// <summary>A cursor over the keys.</summary>
		public KeyCursor GetKeyCursor() { return new KeyCursor(Keys); }
		public TValue Put(TKey key, TValue value) {
			object previous = base[key];
			base[key] = value;
			return previous == null ? default(TValue) : (TValue)previous;
		}
	}

	/// <summary>
	/// String-keyed map that keeps insertion order and ignores case in its keys: Put puts, Get gets.
	/// Mapping lists (xpath to column) and name lookups both use it.
	/// </summary>
	internal class OrderedNameMap : IEnumerable {
		private readonly OrderedDictionary entries = new OrderedDictionary(StringComparer.OrdinalIgnoreCase);

		public void Put(string key, object value) {
			entries[key] = value;
		}
		public object Get(string key) {
			return key == null ? null : entries[key];
		}
		public object Get(object key) {
			return Get(key as string);
		}
		public bool ContainsKey(string key) {
			return key != null && entries.Contains(key);
		}
		public bool Contains(string key) {
			return ContainsKey(key);
		}
		public void Clear() {
			entries.Clear();
		}
		public void Remove(string key) {
			entries.Remove(key);
		}
		public int Count {
			get { return entries.Count; }
		}
		/// <summary>The count of entries.</summary>
		public int Size() {
			return entries.Count;
		}
		/// <summary>A cursor over the keys.</summary>
		public KeyCursor GetKeyCursor() {
			return new KeyCursor(Keys());
		}
		public string[] Keys() {
			string[] keys = new string[entries.Count];
			entries.Keys.CopyTo(keys, 0);
			return keys;
		}
		public IEnumerator GetEnumerator() {
			return entries.GetEnumerator();
		}
	}
}

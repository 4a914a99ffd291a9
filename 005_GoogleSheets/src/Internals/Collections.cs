using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleSheets {
	/// <summary>
	/// Walks an ExpressionList (ExpressionList.CreateEnumerator).
	/// </summary>
	public class ItemEnumerator<T> : IEnumerator<T> {
		private readonly IList<T> items;
		private int index = -1;

		public ItemEnumerator(IList<T> items) { this.items = items; }

		public T Current { get { return items[index]; } }
		object IEnumerator.Current { get { return Current; } }
		public bool MoveNext() { return ++index < items.Count; }
		public void Reset() { index = -1; }
		public void Dispose() { }
	}

	/// <summary>
	/// The part's map: R puts (and gives the value it replaced), m gets (the type's default when the
	/// key is absent), B counts.
	/// </summary>
	public class KeyIndexMap<TKey, TValue> : Dictionary<TKey, TValue> {
		public KeyIndexMap() { }
		public KeyIndexMap(IEqualityComparer<TKey> comparer) : base(comparer) { }

		public TValue R(TKey key, TValue value) {
			TValue previous;
			TryGetValue(key, out previous);
			this[key] = value;
			return previous;
		}

		public TValue m(TKey key) {
			TValue value;
			if (key == null || !TryGetValue(key, out value)) return default(TValue);
			return value;
		}

		public int B() { return Count; }
		/// <summary>Puts a value under a key (R without the replaced value).</summary>
		public void Put(TKey key, TValue value) { this[key] = value; }
		/// <summary>Whether a key of any type is in the map.</summary>
		public bool ContainsKey(object key) { return key is TKey && base.ContainsKey((TKey)key); }
		/// <summary>Removes a key.</summary>
		public void B(TKey key) { Remove(key); }

		/// <summary>The keys, one at a time.</summary>
		public KeyEnumerator n() { return new KeyEnumerator(Keys); }
	}

	/// <summary>
	/// The part's growable list: m counts, K gets by index (the type's default past the end, as the
	/// error parser reads codes and messages side by side), y removes at an index, s inserts at an
	/// index.
	/// </summary>
	public class GrowableList<T> : List<T> {
		public GrowableList() { }
		public GrowableList(int capacity) : base(capacity) { }

		public int m() { return Count; }
		public T K(int index) { return index < Count ? this[index] : default(T); }
		public T y(int index) {
			T item = this[index];
			RemoveAt(index);
			return item;
		}
		public void s(T item, int index) { Insert(index, item); }
	}

	/// <summary>An untyped list: g counts, p gets by index, j removes at an index.</summary>
	public class ItemList : ArrayList {
		public int g() { return Count; }
		/// <summary>The readable names the XMPP client uses.</summary>
		public int GetCount() { return Count; }
		public object GetItem(int index) { return this[index]; }
		public object ItemAt(int index) { return this[index]; }
		public void SetItem(object item, int index) { this[index] = item; }
		/// <summary>Cuts the list to a length, or fills it with nulls to it.</summary>
		public void SetSize(int size) {
			if (size < Count) RemoveRange(size, Count - size);
			while (Count < size) Add(null);
		}
		public void RemoveItem(object item) { Remove(item); }
		public void RemoveItemAt(int index) { RemoveAt(index); }
		public object p(int index) { return this[index]; }
		public object j(int index) {
			object item = this[index];
			RemoveAt(index);
			return item;
		}
	}

	/// <summary>An untyped list whose R gives the count.</summary>
	public class ObjectList : ArrayList {
		public ObjectList() { }
		public ObjectList(int capacity) : base(capacity) { }
		public int R() { return Count; }
		/// <summary>Inserts a value at a place.</summary>
		public void m(int index, object value) { Insert(index, value); }
		/// <summary>Sets the value at a place.</summary>
		public void O(int index, object value) { this[index] = value; }
		/// <summary>The value at a place.</summary>
		public object s(int index) { return this[index]; }
		/// <summary>The readable and other names the feed operations and archive code use: the value at a place, the count, adding a collection.</summary>
		public object I(int index) { return this[index]; }
		public object Get(int index) { return this[index]; }
		public object GetItem(int index) { return this[index]; }
		public int Size() { return Count; }
		public int GetCount() { return Count; }
		public void AddAll(ICollection values) { AddRange(values); }
	}

	/// <summary>An untyped map: p puts, O gets (null when absent), A counts.</summary>
	public class ObjectMap : Hashtable {
		public ObjectMap() { }
		public ObjectMap(int capacity) : base(capacity) { }
		public void p(object key, object value) { this[key] = value; }
		public void Put(object key, object value) { this[key] = value; }
		public object O(object key) { return this[key]; }
		public object Get(object key) { return this[key]; }
		public int GetCount() { return Count; }
		public KeyEnumerator GetKeys() { return new KeyEnumerator(Keys); }
		public int A() { return Count; }

		/// <summary>The keys, one at a time.</summary>
		public KeyEnumerator F() { return new KeyEnumerator(Keys); }
	}

	/// <summary>Walks the keys of a map as they were when it began: HasMoreElements tells whether one is left, NextElement gives it.</summary>
	public sealed class KeyEnumerator {
		private readonly object[] keys;
		private int index;

		public KeyEnumerator(ICollection keys) {
			this.keys = new object[keys.Count];
			keys.CopyTo(this.keys, 0);
		}

		public bool HasMoreElements() { return index < keys.Length; }
		public object NextElement() { return keys[index++]; }
	}
}

namespace GoogleSheets {
	/// <summary>Values grouped under a key (the columns of each table): NV gets a group, fw adds one.</summary>
	public class GroupedColumnDictionary<TKey, TValue> : Dictionary<TKey, TValue> {
		public GroupedColumnDictionary(IEqualityComparer<TKey> comparer) : base(comparer) { }

		public TValue NV(TKey key) { return this[key]; }
		public void fw(TKey key, TValue value) { Add(key, value); }
	}
}

using System;
using System.Collections;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>Steps through the keys of a map: Dn moves to the next, DS is the key there.</summary>
	internal sealed class KeyEnumerator
	{
		private readonly IEnumerator keys;

		public KeyEnumerator(IEnumerable keys) { this.keys = new ArrayList(keys as ICollection ?? new ArrayList()).GetEnumerator(); }

		/// <summary>Moves to the next key; false past the last.</summary>
		public bool Dn() { return this.keys.MoveNext(); }

		/// <summary>The key at the position.</summary>
		public object DS() { return this.keys.Current; }

		private bool peeked, hasMore;

		/// <summary>Whether a key follows (without moving on).</summary>
		public bool hasNext()
		{
			if (!this.peeked) { this.hasMore = this.keys.MoveNext(); this.peeked = true; }
			return this.hasMore;
		}

		/// <summary>Moves to the next key and gives it.</summary>
		public object next()
		{
			if (!this.peeked) this.keys.MoveNext();
			this.peeked = false;
			return this.keys.Current;
		}
	}

	/// <summary>Steps through the entries of a list (the current entry also as get_Current()).</summary>
	internal sealed class ColumnEnumerator<T> : ItemEnumerator<T>
	{
		public ColumnEnumerator(IEnumerable<T> items) : base(items) { }

		public T get_Current() { return this.items.Current; }
	}

	/// <summary>A list of values (names, row values) read by position.</summary>
	internal class EventQueue : List<object>
	{
		public EventQueue() { }

		public EventQueue(int capacity) : base(capacity) { }

		/// <summary>The number of entries.</summary>
		public int F() { return this.Count; }

		/// <summary>The entry at the index.</summary>
		public object vJ(int index) { return this[index]; }

		/// <summary>The entry at the index.</summary>
		public object vS(int index) { return this[index]; }

		/// <summary>The last entry.</summary>
		public object b() { return this[this.Count - 1]; }

		/// <summary>Puts the value at the index.</summary>
		public void h(object value, int index) { this[index] = value; }

		/// <summary>Sets the entry at the index (h with its arguments the other way round).</summary>
		public void a(int index, object value) { this[index] = value; }

		// The names the readable operations (GetRoleAssignmentMemberActivity) call.
		public int size() { return this.Count; }
		public int Size() { return this.Count; }
		public object ItemAt(int index) { return this[index]; }
		public object ValueAt(int index) { return this[index]; }
		public void SetAt(int index, object value) { this[index] = value; }
		public void Resize(int count) { this.vQ(count); }

		/// <summary>Removes the entry at the index.</summary>
		public void vf(int index) { this.RemoveAt(index); }
		public object get(int index) { return this[index]; }
		/// <summary>Inserts the value at the index (the ones from there on move up).</summary>
		public void l(object value, int index) { this.Insert(index, value); }

		/// <summary>Adds all entries of the other list.</summary>
		public void vv(EventQueue other) { this.AddRange(other); }

		/// <summary>Sets the number of entries: cuts the list or fills it with nulls.</summary>
		public void vQ(int count)
		{
			if (count < this.Count) this.RemoveRange(count, this.Count - count);
			while (this.Count < count) this.Add(null);
		}
	}

	/// <summary>The key walks and reads the part calls on the engine's maps and lists.</summary>
	internal static class CollectionWalks
	{
		/// <summary>The keys of the map.</summary>
		public static KeyEnumerator b<TKey, TValue>(this StringDictionary<TKey, TValue> map) { return new KeyEnumerator(map.Keys); }

		/// <summary>The names of the store.</summary>
		public static KeyEnumerator i(this NameValueStore store) { return new KeyEnumerator(store.Keys); }

		/// <summary>The value under the name, or null.</summary>
		public static object r(this NameValueStore store, string name)
		{
			object value;
			return store.TryGetValue(name, out value) ? value : null;
		}

		/// <summary>Puts the value under the name.</summary>
		public static void s(this NameValueStore store, string name, object value) { store[name] = value; }

		/// <summary>s under the name the list item listing (ListItemsActivity) calls.</summary>
		public static void put(this NameValueStore store, string name, object value) { store.s(name, value); }

		/// <summary>The number of names.</summary>
		public static int e(this NameValueStore store) { return store.Count; }

		/// <summary>Whether the name stands in the store.</summary>
		public static bool Contains(this NameValueStore store, string name) { return store.ContainsKey(name); }

		// A key given as an object (the OAuth client's parameter maps): its text.
		public static bool ContainsKey(this NameValueStore store, object key) { return key != null && store.ContainsKey(key.ToString()); }
		public static object r(this NameValueStore store, object key) { return key == null ? null : store.r(key.ToString()); }
		public static void Add(this ItemCollection<string> list, object value) { list.Add(value == null ? null : value.ToString()); }
		public static bool Contains(this ItemCollection<string> list, object value) { return list.Contains(value == null ? null : value.ToString()); }

		/// <summary>The entries of the list.</summary>
		public static ColumnEnumerator<T> b<T>(this ValueList<T> list) { return new ColumnEnumerator<T>(list); }
	}
}

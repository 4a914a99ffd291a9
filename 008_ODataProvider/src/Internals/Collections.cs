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
		/// <summary>The number of entries.</summary>
		public int F() { return this.Count; }

		/// <summary>The entry at the index.</summary>
		public object vJ(int index) { return this[index]; }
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
			string value;
			return store.TryGetValue(name, out value) ? value : null;
		}

		/// <summary>Puts the value under the name.</summary>
		public static void s(this NameValueStore store, string name, string value) { store[name] = value; }

		/// <summary>The entries of the list.</summary>
		public static ColumnEnumerator<T> b<T>(this ValueList<T> list) { return new ColumnEnumerator<T>(list); }
	}
}

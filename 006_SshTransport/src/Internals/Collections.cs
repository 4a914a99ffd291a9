using System;
using System.Collections.Generic;

namespace SshTransport
{
	/// <summary>
	/// List of the part's objects; GetCount gives the count, GetAt the item at an index.
	/// </summary>
	internal class ObjectList<T> : List<T>
	{
		public int GetCount() { return Count; }
		public T GetAt(int index) { return this[index]; }
	}

	/// <summary>
	/// Ordered list used as a queue of packets; GetCount gives the count, GetAt the item at an index.
	/// </summary>
	internal class PacketQueue<T> : List<T>
	{
		public int GetCount() { return Count; }
		public T GetAt(int index) { return this[index]; }
	}

	/// <summary>
	/// Growable typed list; ToArray copies it into an array, GetCount gives the count, GetAt the item
	/// at an index.
	/// </summary>
	internal class ParameterCollection<TItem> : List<TItem>
	{
		public int GetCount() { return Count; }
		public TItem GetAt(int index) { return this[index]; }
		public TItem[] ToArray(Type type) { return ToArray(); }
		public RowCursor<TItem> GetCursor() { return new RowCursor<TItem>(this); }

		/// <summary>The connection's property names (the engine's list) as this list.</summary>
		public static implicit operator ParameterCollection<TItem>(global::ODataProvider.ValueList<TItem> items)
		{
			ParameterCollection<TItem> list = new ParameterCollection<TItem>();
			foreach (TItem item in items) list.Add(item);
			return list;
		}
	}

	/// <summary>Walks a list: MoveNext, get_Current, Dispose.</summary>
	internal sealed class RowCursor<T> : IDisposable
	{
		private readonly List<T> items;
		private int index = -1;

		public RowCursor(List<T> items) { this.items = items; }

		public bool MoveNext() { return ++index < items.Count; }
		public T get_Current() { return items[index]; }
		public void Dispose() { }
	}

	/// <summary>
	/// Untyped list of ints and strings: Add adds, GetInt/GetString read as int/string, IndexOf finds
	/// a string, GetCount counts, Clear clears.
	/// </summary>
	internal class ValueList : List<object>
	{
		public int GetInt(int index) { return (int)this[index]; }
		public string GetString(int index) { return (string)this[index]; }
		public int GetCount() { return Count; }
	}

	/// <summary>
	/// Map from key to value; Put puts a value, Get reads it (default when the key is missing).
	/// </summary>
	internal class MultiValueMap<K, V> : Dictionary<K, V>
	{
		public void Put(K key, V value) { this[key] = value; }
		public V Get(K key)
		{
			V value;
			return (key != null && TryGetValue(key, out value)) ? value : default(V);
		}
	}

	/// <summary>
	/// Case-insensitive set of names handed out while building column metadata.
	/// </summary>
	internal class NameMap : System.Collections.Hashtable
	{
		public NameMap() : base(StringComparer.OrdinalIgnoreCase) { }

		public void Put(object name, object value) { this[name] = value; }
		public int GetCount() { return Count; }
	}
}

using System;
using System.Collections;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>
	/// The provider's list: x and H give the count, RK reads by index, V sets by index, C adds a
	/// list, F gives an array and P an enumerator.
	/// </summary>
	internal class ItemList<T> : List<T>
	{
		public ItemList()
		{
		}

		public ItemList(int capacity) : base(capacity)
		{
		}

		public ItemList(IEnumerable<T> items) : base(items)
		{
		}

		public int x()
		{
			return Count;
		}

		public int H()
		{
			return Count;
		}

		public T Get(int index)
		{
			return this[index];
		}

		public T RK(int index)
		{
			return this[index];
		}

		public void V(int index, T value)
		{
			this[index] = value;
		}

		public void C(IEnumerable<T> items)
		{
			AddRange(items);
		}

		public T[] x(Type type)
		{
			return ToArray();
		}

		public T[] F()
		{
			return ToArray();
		}

		public RecordEnumerator<T> P()
		{
			return new RecordEnumerator<T>(this);
		}

		/// <summary>The count (y), the item at an index (V), removing one (f), adding a collection's items (D).</summary>
		public int y()
		{
			return Count;
		}

		public T V(int index)
		{
			return this[index];
		}

		public void f(int index)
		{
			RemoveAt(index);
		}

		public void D(ICollection items)
		{
			foreach (object item in items) Add((T)item);
		}
	}

	/// <summary>A list of results (rows, names), with the same members as ItemList.</summary>
	internal class ResultList<T> : ItemList<T>
	{
		public ResultList()
		{
		}

		public ResultList(int capacity) : base(capacity)
		{
		}

		/// <summary>A name, value, name, value... list as a map.</summary>
		public static implicit operator System.Collections.Hashtable(ResultList<T> pairs)
		{
			System.Collections.Hashtable map = new System.Collections.Hashtable(StringComparer.OrdinalIgnoreCase);
			for (int i = 0; pairs != null && i + 1 < pairs.Count; i += 2)
			{
				map[Convert.ToString(pairs[i])] = pairs[i + 1];
			}
			return map;
		}

		/// <summary>A name, value, name, value... list as the extra info of a column.</summary>
		public static implicit operator SharePointProvider.RequestParameters(ResultList<T> pairs)
		{
			SharePointProvider.RequestParameters map = new SharePointProvider.RequestParameters();
			for (int i = 0; pairs != null && i + 1 < pairs.Count; i += 2)
			{
				map.Add(Convert.ToString(pairs[i]), pairs[i + 1]);
			}
			return map;
		}
	}

	/// <summary>A list of values, with the same members as ItemList; q counts, E reads by index, C(index) removes one.</summary>
	internal class ValueList<T> : ItemList<T>
	{
		public int q()
		{
			return Count;
		}

		public T E(int index)
		{
			return this[index];
		}

		public void C(int index)
		{
			RemoveAt(index);
		}
	}

	/// <summary>Enumerates a list (its P()); disposing ends the walk.</summary>
	internal sealed class RecordEnumerator<T> : IEnumerator<T>
	{
		private readonly IList<T> items;
		private int index = -1;

		public RecordEnumerator(IList<T> items)
		{
			this.items = items;
		}

		public T Current
		{
			get { return items[index]; }
		}

		object IEnumerator.Current
		{
			get { return Current; }
		}

		public bool MoveNext()
		{
			index++;
			return index < items.Count;
		}

		public void Reset()
		{
			index = -1;
		}

		public void Dispose()
		{
			index = items.Count;
		}
	}

	/// <summary>
	/// A map of names to values without regard to case: O puts, G gives the count.
	/// </summary>
	internal class NameValueTable : Dictionary<string, object>
	{
		public NameValueTable() : base(StringComparer.OrdinalIgnoreCase)
		{
		}

		public NameValueTable(int capacity) : base(capacity, StringComparer.OrdinalIgnoreCase)
		{
		}

		/// <summary>The pairs as a map.</summary>
		public static implicit operator System.Collections.Hashtable(NameValueTable request)
		{
			return request == null ? null : new System.Collections.Hashtable(request, StringComparer.OrdinalIgnoreCase);
		}

		public void O(string key, object value)
		{
			this[key] = value;
		}

		public int G()
		{
			return Count;
		}

		public bool Contains(string key)
		{
			return key != null && ContainsKey(key);
		}

		/// <summary>Walks the keys.</summary>
		public KeyCursor y()
		{
			return new KeyCursor(new ArrayList(Keys));
		}

		/// <summary>The value of a key, or null.</summary>
		public object M(string key)
		{
			object value;
			return key != null && TryGetValue(key, out value) ? value : null;
		}
	}

	/// <summary>A list of objects (a row's values, headers): d and O read, Add adds.</summary>
	internal class ObjectList : List<object>
	{
		public ObjectList()
		{
		}

		public ObjectList(int capacity) : base(capacity)
		{
		}

		/// <summary>The count.</summary>
		public int d()
		{
			return Count;
		}

		public int b()
		{
			return Count;
		}

		/// <summary>Widens the list with empty items to a size (k).</summary>
		public void k(int size)
		{
			while (Count < size) Add(null);
		}

		/// <summary>Adds the items of another list (S).</summary>
		public void S(ObjectList items)
		{
			AddRange(items);
		}

		/// <summary>Sets the item at an index (r).</summary>
		public void r(object value, int index)
		{
			this[index] = value;
		}

		/// <summary>The item at an index.</summary>
		public object V(int index)
		{
			return this[index];
		}

		public object O(int index)
		{
			return this[index];
		}
	}

	/// <summary>A text builder: Append appends.</summary>
	internal sealed class TextBuilder
	{
		private readonly System.Text.StringBuilder text;

		public TextBuilder()
		{
			text = new System.Text.StringBuilder();
		}

		public TextBuilder(int capacity)
		{
			text = new System.Text.StringBuilder(capacity);
		}

		public TextBuilder(string value)
		{
			text = new System.Text.StringBuilder(value);
		}

		public TextBuilder Append(object value)
		{
			text.Append(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			return this;
		}

		public TextBuilder Append(char value)
		{
			text.Append(value);
			return this;
		}

		public TextBuilder Append(string value)
		{
			text.Append(value);
			return this;
		}

		public int W()
		{
			return text.Length;
		}

		/// <summary>Empties the text.</summary>
		public void Clear()
		{
			text.Length = 0;
		}

		/// <summary>Where a text first stands in it, or -1.</summary>
		public int O(string value)
		{
			return text.ToString().IndexOf(value, StringComparison.Ordinal);
		}

		/// <summary>Cuts the text back to a length.</summary>
		public void C(int length)
		{
			text.Length = length;
		}

		public override string ToString()
		{
			return text.ToString();
		}
	}

	/// <summary>A command's parsed statements by text.</summary>
	internal class SqlParserCache<TKey, TValue>
	{
		private readonly Dictionary<TKey, TValue> items = new Dictionary<TKey, TValue>();

		/// <summary>Walks the keys (M).</summary>
		public KeyCursor M()
		{
			lock (items) return new KeyCursor(new ArrayList(items.Keys));
		}

		public void Clear()
		{
			lock (items) items.Clear();
		}

		public bool ContainsKey(TKey key)
		{
			lock (items) return items.ContainsKey(key);
		}

		public TValue Get(TKey key)
		{
			TValue value;
			lock (items) return items.TryGetValue(key, out value) ? value : default(TValue);
		}

		public void Set(TKey key, TValue value)
		{
			lock (items) items[key] = value;
		}

		/// <summary>The value of a key, or the default (H).</summary>
		public TValue H(TKey key)
		{
			return Get(key);
		}

		/// <summary>Registers a value under a key (k).</summary>
		public bool Contains(object key)
		{
			return key is TKey && ContainsKey((TKey)key);
		}

		public void k(TKey key, TValue value)
		{
			Set(key, value);
		}

		public ICollection<TKey> Keys()
		{
			lock (items) return new List<TKey>(items.Keys);
		}
	}
}

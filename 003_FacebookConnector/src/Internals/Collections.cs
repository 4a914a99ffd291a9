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
	}

	/// <summary>A list of results (rows, names), with the same members as ItemList.</summary>
	internal class ResultList<T> : ItemList<T>
	{
	}

	/// <summary>A list of values, with the same members as ItemList.</summary>
	internal class ValueList<T> : ItemList<T>
	{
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
	internal class TokenRequest : Dictionary<string, object>
	{
		public TokenRequest() : base(StringComparer.OrdinalIgnoreCase)
		{
		}

		public void O(string key, object value)
		{
			this[key] = value;
		}

		public int G()
		{
			return Count;
		}

		/// <summary>The value of a key, or null.</summary>
		public object M(string key)
		{
			object value;
			return key != null && TryGetValue(key, out value) ? value : null;
		}
	}

	/// <summary>A list of objects (a row's values, headers): d and O read, Add adds.</summary>
	internal class ObjectList2 : List<object>
	{
		public ObjectList2()
		{
		}

		public ObjectList2(int capacity) : base(capacity)
		{
		}
	}

	/// <summary>A text builder: Be appends.</summary>
	internal sealed class TextBuilder
	{
		private readonly System.Text.StringBuilder text = new System.Text.StringBuilder();

		public TextBuilder Be(string value)
		{
			text.Append(value);
			return this;
		}

		public int W()
		{
			return text.Length;
		}

		public override string ToString()
		{
			return text.ToString();
		}
	}
}

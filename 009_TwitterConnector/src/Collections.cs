using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>
    /// Ordered string-keyed map of the part: request parameters, filters, column maps. Keys keep
    /// the order in which they were first added.
    /// </summary>
    internal partial class ItemBag
    {
        private readonly List<string> keys = new List<string>();
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        /// <summary>Puts a value; an existing key keeps its place and gets the new value.</summary>
        public void Add(string key, object value)
        {
            if (!values.ContainsKey(key))
                keys.Add(key);
            values[key] = value;
        }

        /// <summary>The value for key, or null.</summary>
        public object Get(string key)
        {
            object value;
            return values.TryGetValue(key, out value) ? value : null;
        }

        public bool ContainsKey(string key)
        {
            return values.ContainsKey(key);
        }

        public void Remove(string key)
        {
            if (values.Remove(key))
                keys.Remove(key);
        }

        public void Clear()
        {
            keys.Clear();
            values.Clear();
        }

        /// <summary>The number of keys.</summary>
        public int Count()
        {
            return keys.Count;
        }

        /// <summary>A cursor over a snapshot of the keys.</summary>
        public Cursor GetCursor()
        {
            return new Cursor(keys.ToArray());
        }

        internal IEnumerable<string> Keys
        {
            get { return keys; }
        }
    }

    /// <summary>
    /// Forward cursor: MoveNext moves to the next entry and says whether there is one, GetCurrent returns it.
    /// </summary>
    internal class Cursor
    {
        private readonly object[] items;
        private int index = -1;

        public Cursor(object[] items)
        {
            this.items = items;
        }

        public bool MoveNext()
        {
            index++;
            return index < items.Length;
        }

        public object GetCurrent()
        {
            return items[index];
        }
    }

    /// <summary>
    /// List of objects: Count is the count, Get the item at an index.
    /// </summary>
    internal partial class ItemList
    {
        private readonly List<object> items;

        public ItemList()
        {
            items = new List<object>();
        }

        public ItemList(int capacity)
        {
            items = new List<object>(capacity);
        }

        public void Add(object item)
        {
            items.Add(item);
        }

        public void Clear()
        {
            items.Clear();
        }

        public bool Contains(object item)
        {
            return items.Contains(item);
        }

        public int Count()
        {
            return items.Count;
        }

        public object Get(int index)
        {
            return items[index];
        }
    }

    /// <summary>
    /// Typed list used for collected results: Add, Get (item at index) and Count.
    /// </summary>
    internal class IResultSink<T> : IEnumerable<T>
    {
        private readonly List<T> items = new List<T>();

        public IResultSink()
        {
        }

        private IResultSink(IEnumerable<T> items)
        {
            this.items.AddRange(items);
        }

        /// <summary>A list the engine hands out (the connection's property names) as a sink.</summary>
        public static implicit operator IResultSink<T>(ODataProvider.ValueList<T> list)
        {
            return new IResultSink<T>(list);
        }

        public bool Contains(T item)
        {
            return items.Contains(item);
        }

        /// <summary>The items as an array (of the given element type, when one is given).</summary>
        public T[] ToArray()
        {
            return items.ToArray();
        }

        public T[] ToArray(Type elementType)
        {
            return items.ToArray();
        }

        /// <summary>Adds every item of another sink.</summary>
        public void AddAll(IResultSink<T> other)
        {
            items.AddRange(other.items);
        }

        internal List<T> ToList()
        {
            return new List<T>(items);
        }

        public IEnumerator<T> GetEnumerator()
        {
            return items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return items.GetEnumerator();
        }

        public void Add(T item)
        {
            items.Add(item);
        }

        public T Get(int index)
        {
            return items[index];
        }

        public int Count()
        {
            return items.Count;
        }
    }

    /// <summary>
    /// Typed list of names: Add, Get (item at index) and Count.
    /// </summary>
    internal partial class StringCollection<T>
    {
        private readonly List<T> items = new List<T>();

        public void Add(T item)
        {
            items.Add(item);
        }

        public T Get(int index)
        {
            return items[index];
        }

        public int Count()
        {
            return items.Count;
        }
    }

    /// <summary>
    /// Typed hash table: Add puts, Get gets (default when missing); GetCursor is a cursor over the
    /// keys in the order they were first put, Count their number.
    /// </summary>
    internal class IndexTable<TKey, TValue>
    {
        private readonly Dictionary<TKey, TValue> map = new Dictionary<TKey, TValue>();
        private readonly List<TKey> keys = new List<TKey>();

        public void Add(TKey key, TValue value)
        {
            if (!map.ContainsKey(key))
                keys.Add(key);
            map[key] = value;
        }

        public TValue Get(TKey key)
        {
            TValue value;
            return map.TryGetValue(key, out value) ? value : default(TValue);
        }

        public bool ContainsKey(TKey key)
        {
            return map.ContainsKey(key);
        }

        public Cursor GetCursor()
        {
            object[] items = new object[keys.Count];
            for (int n = 0; n < keys.Count; n++)
                items[n] = keys[n];
            return new Cursor(items);
        }

        public int Count()
        {
            return keys.Count;
        }
    }

    /// <summary>
    /// String builder of the part: Append adds text, AppendLine adds a line, Length is the length.
    /// </summary>
    internal partial class TextBuilder
    {
        private readonly StringBuilder sb = new StringBuilder();

        public TextBuilder Append(char c)
        {
            sb.Append(c);
            return this;
        }

        public TextBuilder Append(string text)
        {
            sb.Append(text);
            return this;
        }

        public TextBuilder AppendLine(string text)
        {
            sb.Append(text).Append('\n');
            return this;
        }

        public int Length()
        {
            return sb.Length;
        }

        public void SetLength(int length)
        {
            sb.Length = length;
        }

        public override string ToString()
        {
            return sb.ToString();
        }
    }
}

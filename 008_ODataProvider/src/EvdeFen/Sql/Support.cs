// The few 008 helpers that the engine's own files name (ColumnInfo, SqlAlterTableStatement and
// the interfaces), under the namespaces and names those files import. The engine builds on its
// own, so it holds them itself.
using System;
using System.Collections;
using System.Collections.Generic;

namespace SharePointProvider
{
    /// <summary>A list that converts to a typed array.</summary>
    internal class ItemList<T> : List<T>
    {
        public Array ToArray(Type type)
        {
            Array array = Array.CreateInstance(type, Count);
            ((ICollection)this).CopyTo(array, 0);
            return array;
        }
    }

    /// <summary>Walks the keys of a RequestParameters map.</summary>
    public sealed class KeyEnumerator
    {
        private readonly IEnumerator _keys;

        internal KeyEnumerator(IEnumerable keys)
        {
            _keys = new ArrayList((ICollection)keys).GetEnumerator();
        }

        public bool MoveNext()
        {
            return _keys.MoveNext();
        }

        public object GetCurrent()
        {
            return _keys.Current;
        }
    }

    /// <summary>A map of named values, kept in the order they were added.</summary>
    public class RequestParameters
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();
        private readonly List<string> _keys = new List<string>();

        public void Add(string key, object value)
        {
            if (!_values.ContainsKey(key))
                _keys.Add(key);
            _values[key] = value;
        }

        public object Get(string key)
        {
            object value;
            return _values.TryGetValue(key, out value) ? value : null;
        }

        public bool ContainsKey(string key)
        {
            return _values.ContainsKey(key);
        }

        public KeyEnumerator GetKeys()
        {
            return new KeyEnumerator(_keys);
        }
    }

    internal static class MessageFormatter
    {
        public static string Format(string format, params object[] args)
        {
            return string.Format(format, args);
        }
    }
}

namespace ODataProvider
{
    /// <summary>The list type of the engine's interfaces.</summary>
    public class ValueList<T> : List<T>
    {
        public ValueList()
        {
        }

        public ValueList(IEnumerable<T> items) : base(items)
        {
        }

        public T[] ToArray(Type type)
        {
            return ToArray();
        }
    }

    /// <summary>The map type of the engine's interfaces.</summary>
    public class StringDictionary<TKey, TValue> : Dictionary<TKey, TValue>
    {
    }

    /// <summary>Named properties (texts, indexes, objects), as a connection pool receives them; names without regard to case.</summary>
    public class NameValueStore : Dictionary<string, object>
    {
        public NameValueStore() : base(StringComparer.OrdinalIgnoreCase)
        {
        }

        public NameValueStore(int capacity) : base(capacity, StringComparer.OrdinalIgnoreCase)
        {
        }
    }
}

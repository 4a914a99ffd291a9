// The part's own list and map classes (written from their callers; the first commit's files use
// them under these names, several in the global namespace).
using System;
using System.Collections;
using System.Collections.Generic;

/// <summary>A growable list, with the members the part's files call.</summary>
internal class ItemList<T> : List<T>
{
    public ItemList() { }
    public ItemList(int capacity) : base(capacity) { }
    public ItemList(IEnumerable<T> items) : base(items) { }
    public int Size() => Count;
    public T Lookup(int i) => this[i];
    public T Get(int i) => this[i];
    public void Set(int i, T item) => this[i] = item;
    /// <summary>The items as an array (of the element type given).</summary>
    public T[] ToArray(Type elementType) => ToArray();
    public int GetCount() => Count;
    public void InsertAt(T item, int i) => Insert(i, item);
    public RowEnumerator<T> GetRowEnumerator() => new RowEnumerator<T>(this);
    /// <summary>The items in their natural order (strings ordinally, rows by their ColumnName).</summary>
    public ItemList<T> Sorted()
    {
        ItemList<T> copy = new ItemList<T>(this);
        copy.Sort((a, b) => string.CompareOrdinal(a == null ? null : a.ToString(), b == null ? null : b.ToString()));
        return copy;
    }
}

/// <summary>The same list under the second name the callers use.</summary>
internal class StringList<T> : ItemList<T>
{
    public StringList() { }
    public StringList(IEnumerable<T> items) : base(items) { }
}

/// <summary>The same list under the third name the callers use.</summary>
internal class ColumnList<T> : ItemList<T>
{
    public ColumnList() { }
    public ColumnList(int capacity) : base(capacity) { }
}

/// <summary>Walks a list with MoveNext/Current.</summary>
internal class RowEnumerator<T> : IEnumerator<T>
{
    private readonly IList<T> items;
    private int index = -1;
    public RowEnumerator(IList<T> items) { this.items = items; }
    public T Current => items[index];
    object IEnumerator.Current => Current;
    public bool MoveNext() => ++index < items.Count;
    public void Reset() { index = -1; }
    public void Dispose() { }
}

/// <summary>A map that keeps its keys in insertion order.</summary>
internal class TypeMap<TKey, TValue> : IEnumerable<KeyValuePair<TKey, TValue>>
{
    private readonly Dictionary<TKey, TValue> map;
    private readonly List<TKey> order = new List<TKey>();
    public TypeMap() { map = new Dictionary<TKey, TValue>(); }
    public TypeMap(IEqualityComparer<TKey> comparer) { map = new Dictionary<TKey, TValue>(comparer); }
    public int Count => map.Count;
    public void Add(TKey key, TValue value) { Put(key, value); }
    /// <summary>Puts a value, replacing the one held under the key.</summary>
    public void Put(TKey key, TValue value)
    {
        if (!map.ContainsKey(key)) order.Add(key);
        map[key] = value;
    }
    /// <summary>A walker over a copy of the keys (the map may change meanwhile).</summary>
    public DictionaryCursor GetKeyCursor() => new DictionaryCursor(order);
    public bool ContainsKey(TKey key) => key != null && map.ContainsKey(key);
    /// <summary>The value under the key, or the default when there is none.</summary>
    public TValue Get(TKey key) { TValue v; return key != null && map.TryGetValue(key, out v) ? v : default(TValue); }
    public void Remove(TKey key) { if (map.Remove(key)) order.Remove(key); }
    public void Clear() { map.Clear(); order.Clear(); }
    public IList<TKey> Keys => order;
    public Dictionary<TKey, TValue>.ValueCollection Values => map.Values;
    public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
    {
        foreach (TKey k in order.ToArray()) yield return new KeyValuePair<TKey, TValue>(k, map[k]);
    }
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

/// <summary>The generic map under the name ColumnMap.</summary>
internal class ColumnMap<TKey, TValue> : TypeMap<TKey, TValue>
{
}

/// <summary>An untyped ordered map (object keys and values).</summary>
internal class ColumnMap : TypeMap<object, object>
{
    public DictionaryCursor GetCursor() => new DictionaryCursor(this);
    public object GetValue(object key) => Get(key);
    public void add(object key, object value) => Put(key, value);
}

/// <summary>Walks the keys of a map: MoveNext()/CanRead() move on, GetCurrent() gives the key.</summary>
internal class DictionaryCursor
{
    private readonly object[] keys;
    private int index = -1;
    public DictionaryCursor(ColumnMap map) { keys = new List<object>(map.Keys).ToArray(); }
    public DictionaryCursor(IEnumerable keys) { List<object> copy = new List<object>(); foreach (object k in keys) copy.Add(k); this.keys = copy.ToArray(); }
    public bool MoveNext() => ++index < keys.Length;
    public bool CanRead() => MoveNext();
    public object GetCurrent() => keys[index];
}

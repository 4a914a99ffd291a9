using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The part's list: a List&lt;T&gt; that also answers to the Java-style and short member names its
	/// callers use.
	/// </summary>
	internal class SimpleList<T> : List<T> {
		public SimpleList() { }
		public SimpleList(int capacity) : base(capacity) { }
		public SimpleList(IEnumerable<T> items) : base(items) { }
		/// <summary>The engine's list of values as the part's list (a copy).</summary>
		public static implicit operator SimpleList<T>(ODataProvider.ValueList<T> list) { return list == null ? null : new SimpleList<T>(list); }
		public int size() { return Count; }
		public T get(int index) { return this[index]; }
		public void set(int index, T value) { this[index] = value; }
		public int K() { return Count; }
		public T yO(int index) { return this[index]; }
		/// <summary>Walks the items.</summary>
		public ItemEnumerator<T> L() { return new ItemEnumerator<T>(GetEnumerator()); }
		public void e(int index, T value) { this[index] = value; }
		public int Size() { return Count; }
		public T Get(int index) { return this[index]; }
		public void Set(int index, T value) { this[index] = value; }
		public T[] p(Type elementType) { return ToArray(); }
		/// <summary>The count and an item as methods (as the join cursor reads them).</summary>
		public int get_Count() { return Count; }
		public T get_Item(int index) { return this[index]; }
	}

	/// <summary>Walks a list's items; disposing it ends the walk.</summary>
	internal class ItemEnumeratorBase<T> : IEnumerator<T> {
		private List<T>.Enumerator inner;
		public ItemEnumeratorBase(List<T>.Enumerator inner) { this.inner = inner; }
		public T Current { get { return inner.Current; } }
		object IEnumerator.Current { get { return inner.Current; } }
		public bool MoveNext() { return inner.MoveNext(); }
		public void Reset() { throw new NotSupportedException(); }
		public void Dispose() { inner.Dispose(); }
	}

	/// <summary>The walk with the current item also as a method (get_Current, as the join cursor reads it).</summary>
	internal sealed class ItemEnumerator<T> : ItemEnumeratorBase<T> {
		public ItemEnumerator(List<T>.Enumerator inner) : base(inner) { }
		public T get_Current() { return Current; }
	}

	/// <summary>
	/// A list of records (names, rows) collected while a response is read.
	/// </summary>
	internal class RecordList<T> : List<T> {
		public RecordList() { }
		public int c() { return Count; }
		/// <summary>Takes the item at the index off the list.</summary>
		public T o(int index) { T item = this[index]; RemoveAt(index); return item; }
		public T S(int index) { return this[index]; }
	}

	/// <summary>
	/// An untyped list of values, grown or cut with setSize; a row's values are held in one.
	/// </summary>
	internal class CallbackList : ArrayList {
		public CallbackList() { }
		public CallbackList(int capacity) : base(capacity) { }
		public int size() { return Count; }
		public object get(int index) { return this[index]; }
		public void set(int index, object value) { this[index] = value; }
		public int v() { return Count; }
		public object D(int index) { return this[index]; }
		/// <summary>Walks the items.</summary>
		public NodeEnumerator c() { return new NodeEnumerator(GetEnumerator()); }
		public void I(int index, object value) { this[index] = value; }
		/// <summary>Puts a value at an index at or past the end, filling the gap with nulls.</summary>
		public void Q(int index, object value) {
			while (Count < index) Add(null);
			Insert(index, value);
		}
		public void setSize(int n) {
			if (n < Count) RemoveRange(n, Count - n);
			while (Count < n) Add(null);
		}
	}

	/// <summary>
	/// A typed map that returns the default value, not an exception, for a key it does not hold.
	/// </summary>
	internal class KeyedRows<TKey, TValue> : Dictionary<TKey, TValue> {
		public KeyedRows() { }
		public KeyedRows(IEqualityComparer<TKey> comparer) : base(comparer) { }
		public TValue getValue(TKey key) {
			TValue v;
			return key != null && TryGetValue(key, out v) ? v : default(TValue);
		}
		public void put(TKey key, TValue value) { this[key] = value; }
		public int size() { return Count; }
		public void x(TKey key, TValue value) { this[key] = value; }
		public TValue Get(TKey key) { return getValue(key); }
		public void Put(TKey key, TValue value) { this[key] = value; }
		public int g() { return Count; }
		/// <summary>Walks the keys.</summary>
		public NodeEnumerator L() { return new NodeEnumerator(Keys.GetEnumerator()); }
	}

	/// <summary>
	/// Walks a collection: MoveNext moves to the next item and says whether there is one, GetCurrent returns it.
	/// </summary>
	internal class NodeEnumerator {
		private readonly IEnumerator inner;
		public NodeEnumerator(IEnumerator inner) { this.inner = inner; }
		public bool MoveNext() { return inner.MoveNext(); }
		public object GetCurrent() { return inner.Current; }
	}

	/// <summary>
	/// An untyped map (a Hashtable) with the member names its callers use; a missing key reads as
	/// null.
	/// </summary>
	internal class ObjectDictionary : Hashtable {
		public ObjectDictionary() { }
		public void put(object key, object value) { this[key] = value; }
		public void Put(object key, object value) { this[key] = value; }
		public object get(object key) { return this[key]; }
		public int size() { return Count; }
		public void H(object key, object value) { this[key] = value; }
		public object M(object key) { return this[key]; }
		public int U() { return Count; }
		public void SetValue(object key, object value) { this[key] = value; }
		/// <summary>Walks the keys.</summary>
		public NodeEnumerator H() { return new NodeEnumerator(new ArrayList(Keys).GetEnumerator()); }
	}

	/// <summary>
	/// The part's string builder.
	/// </summary>
	internal class TextBuffer {
		private readonly StringBuilder sb;
		public TextBuffer() { sb = new StringBuilder(); }
		public TextBuffer(string s) { sb = new StringBuilder(s); }
		public TextBuffer(int capacity) { sb = new StringBuilder(capacity); }
		public void D(int n) { sb.Length = n; }
		public TextBuffer append(object o) { sb.Append(o); return this; }
		public TextBuffer Append(object o) { sb.Append(o); return this; }
		public int Length() { return sb.Length; }
		public int J() { return sb.Length; }
		public int length() { return sb.Length; }
		public void setLength(int n) { sb.Length = n; }
		public override string ToString() { return sb.ToString(); }
	}
}

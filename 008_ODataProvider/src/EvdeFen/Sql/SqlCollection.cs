/*
 * Wraps a List<T> behind index-based methods for the parts of a parsed statement. Enumeration uses
 * SqlCollectionEnum, which reads the same live list by index instead of a copy. Clone builds a new
 * list and clones each item that is ISqlCloneable.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>
    /// The ordered list that holds the parts of a statement: its columns, tables, joins, order
    /// specs and function arguments.
    /// </summary>
    public class SqlCollection<T> : ISqlCloneable, IEnumerable<T>
    {
        /// <summary>
        /// Never null: both constructors create it, and AddAll and Clone reach into another
        /// collection's list directly.
        /// </summary>
        private readonly List<T> _items;

        public SqlCollection()
        {
            _items = new List<T>();
        }

        public SqlCollection(IEnumerable<T> items)
        {
            // Copies the items into a new list, so later changes to the source don't show here; a
            // null sequence throws ArgumentNullException.
            _items = new List<T>(items);
        }

        public int Size()
        {
            return _items.Count;
        }

        public bool IsEmpty()
        {
            return _items.Count == 0;
        }

        public T Get(int index)
        {
            return _items[index];
        }

        public void Set(int index, T item)
        {
            _items[index] = item;
        }

        public void Add(T item)
        {
            _items.Add(item);
        }

        public void Add(int index, T item)
        {
            _items.Insert(index, item);
        }

        public void AddAll(SqlCollection<T> items)
        {
            if (items != null)
                _items.AddRange(items._items);
        }

        public bool Remove(T item)
        {
            return _items.Remove(item);
        }

        public T RemoveAt(int index)
        {
            T item = _items[index];
            _items.RemoveAt(index);
            return item;
        }

        public void Clear()
        {
            _items.Clear();
        }

        public int IndexOf(T item)
        {
            return _items.IndexOf(item);
        }

        public bool Contains(T item)
        {
            return _items.Contains(item);
        }

        public T[] ToArray()
        {
            return _items.ToArray();
        }

        public SqlCollectionEnum<T> GetEnumerator()
        {
            // Returns the concrete enumerator, so foreach over a SqlCollection binds here; the
            // interface versions below serve LINQ and other IEnumerable callers.
            return new SqlCollectionEnum<T>(_items);
        }

        IEnumerator<T> IEnumerable<T>.GetEnumerator()
        {
            return GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// A new collection holding the same items; items that are themselves cloneable are
        /// cloned, so a cloned statement shares no tree nodes with its source.
        /// </summary>
        public virtual object Clone()
        {
            SqlCollection<T> copy = new SqlCollection<T>();
            foreach (T item in _items)
            {
                ISqlCloneable cloneable = item as ISqlCloneable;
                // A null item casts to no ISqlCloneable and is added as null; items that are not
                // cloneable, such as strings, are shared.
                copy._items.Add(cloneable != null ? (T)cloneable.Clone() : item);
            }
            return copy;
        }
    }

    /// <summary>Walks a SqlCollection in order.</summary>
    public sealed class SqlCollectionEnum<T> : IEnumerator<T>
    {
        private readonly List<T> _items;
        /// <summary>
        /// Starts before the first item; MoveNext advances before testing, so with two items it
        /// returns true at index 0 and 1, then false at 2.
        /// </summary>
        private int _index = -1;

        internal SqlCollectionEnum(List<T> items)
        {
            _items = items;
        }

        public T Current
        {
            get { return _items[_index]; }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public bool MoveNext()
        {
            // The list is read live, so items added during a walk are reached and removals shift
            // what later steps see.
            return ++_index < _items.Count;
        }

        public void Reset()
        {
            _index = -1;
        }

        public void Dispose()
        {
        }
    }
}

/*
 * Holds parameters in the order they were added, with duplicates allowed. Name lookups strip one
 * leading @ or : from both sides and compare without regard to case, and the first match wins, so
 * "@Id", ":id" and "ID" all find the same parameter.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
    /// <summary>The parameters a command binds, found by place or by name (with or without the @).</summary>
    public class QueryParameterCollection : IEnumerable<QueryParameter>
    {
        private readonly List<QueryParameter> _items = new List<QueryParameter>();

        public void Add(QueryParameter parameter)
        {
            _items.Add(parameter);
        }

        public int Size()
        {
            return _items.Count;
        }

        public int Count
        {
            get { return _items.Count; }
        }

        /// <summary>
        /// An index outside 0..Count-1 throws, as the List indexer does.
        /// </summary>
        public QueryParameter Get(int index)
        {
            return _items[index];
        }

        /// <summary>The parameter of that name, or null.</summary>
        public QueryParameter Get(string name)
        {
            int index = IndexOf(name);
            return index < 0 ? null : _items[index];
        }

        public int IndexOf(string name)
        {
            // A null name stays null and matches a parameter whose name is null.
            string bare = Unprefixed(name);
            for (int i = 0; i < _items.Count; i++)
            {
                if (string.Equals(Unprefixed(_items[i].GetName()), bare, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        public bool ContainsKey(string name)
        {
            return IndexOf(name) >= 0;
        }

        public void RemoveAt(int index)
        {
            _items.RemoveAt(index);
        }

        public void Clear()
        {
            _items.Clear();
        }

        private static string Unprefixed(string name)
        {
            if (name == null)
                return null;
            // Only one prefix character is removed: "@@x" compares as "@x".
            return name.StartsWith("@", StringComparison.Ordinal) || name.StartsWith(":", StringComparison.Ordinal) ? name.Substring(1) : name;
        }

        public IEnumerator<QueryParameter> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}

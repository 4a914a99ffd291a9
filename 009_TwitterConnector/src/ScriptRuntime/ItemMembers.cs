// Stand-in for the script server runtime that isn't in the first commit: the members its
// context and writers call on the part's own record and list classes (Item, ItemList, ItemBag,
// TextBuilder, StringCollection). A script item is the part's Item under a name (ContextName).
using System;
using System.Collections.Generic;

namespace Twitter.Connector
{
    internal partial class Item
    {
        /// <summary>The item's name in its context.</summary>
        internal string ContextName;
        /// <summary>The item it was made from (the output item from the input item).</summary>
        internal Item linked;
        /// <summary>Its names are read without regard to case (always so here) and it is marked as request data.</summary>
        internal bool marked;
        /// <summary>The namespace prefix of its names.</summary>
        internal string prefix = "";

        public Item(string name)
        {
            ContextName = name;
        }

        /// <summary>Sets one value under name, replacing the values held.</summary>
        public void SetAttribute(string name, string value)
        {
            Remove(name);
            if (value != null)
                attributes.Add(new ItemAttribute(name, value));
        }

        /// <summary>Sets the values of a list under name; null removes them.</summary>
        public void SetAttribute(string name, ItemList values)
        {
            Remove(name);
            if (values == null)
                return;
            for (int n = 0; n < values.Count(); n++)
                attributes.Add(new ItemAttribute(name, Convert.ToString(values.Get(n))));
        }

        /// <summary>Declares a namespace prefix (xmlns:prefix).</summary>
        public void DeclareNamespace(string prefix, string uri)
        {
            SetAttribute("xmlns:" + prefix, uri);
        }

        /// <summary>The prefix names without one take.</summary>
        public void SetPrefix(string prefix)
        {
            this.prefix = prefix ?? "";
        }

        /// <summary>The first value under name, or null.</summary>
        public string GetAttribute(string name, bool anyCase)
        {
            return Find(name, 0);
        }

        /// <summary>The values under name, or null when there is none.</summary>
        public ItemList GetValues(string name, bool anyCase)
        {
            ItemList values = new ItemList();
            foreach (ItemAttribute a in attributes)
                if (string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
                    values.Add(a.Value);
            return values.Count() == 0 ? null : values;
        }

        /// <summary>The number of values under name.</summary>
        public int CountValues(string name, bool anyCase)
        {
            return CountValues(name);
        }

        /// <summary>The n-th value (from 1) under name, or "".</summary>
        public string GetValueAt(string name, int n)
        {
            return Find(name, n - 1) ?? "";
        }

        /// <summary>The names that fit the pattern (a trailing * takes any end), each once.</summary>
        public ItemList GetNames(string pattern)
        {
            ItemList names = new ItemList();
            List<string> seen = new List<string>();
            foreach (ItemAttribute a in attributes)
            {
                if (!Helpers.MatchesPattern(a.Name, pattern) || seen.Contains(a.Name.ToLowerInvariant()))
                    continue;
                seen.Add(a.Name.ToLowerInvariant());
                names.Add(a.Name);
            }
            return names;
        }

        /// <summary>All names, each once (a pattern of null takes all).</summary>
        public ItemList GetNames(string pattern, bool anyCase)
        {
            return GetNames(pattern ?? "*");
        }

        /// <summary>Removes the values whose names fit the pattern.</summary>
        public void RemoveMatching(string pattern)
        {
            attributes.RemoveAll(a => Helpers.MatchesPattern(a.Name, pattern));
        }

        /// <summary>Takes every value of another item; replace drops the values of the same names first.</summary>
        public void AddValues(Item other, bool replace)
        {
            if (replace)
                SetAttributes(other.GetAttributes());
            else
                attributes.AddRange(other.GetAttributes());
        }

        public void SetLinked(Item from)
        {
            linked = from;
        }

        public void SetMarked(bool mark)
        {
            marked = mark;
        }
    }

    internal partial class ItemList
    {
        /// <summary>Sets the item at index.</summary>
        public void Set(object item, int index)
        {
            items[index] = item;
        }

        public Cursor GetCursor()
        {
            return new Cursor(items.ToArray());
        }
    }

    internal partial class ItemBag
    {
        public void Add(object key, object value)
        {
            Add((string)key, value);
        }

        public object Get(object key)
        {
            return Get((string)key);
        }
    }

    internal partial class TextBuilder
    {
        public TextBuilder Append(TextBuilder text)
        {
            sb.Append(text.ToString());
            return this;
        }

        /// <summary>Removes the characters from start up to end.</summary>
        public void Remove(int start, int end)
        {
            sb.Remove(start, end - start);
        }
    }

    internal partial class StringCollection<T>
    {
        public bool Contains(T item)
        {
            return items.Contains(item);
        }
    }
}

using System;
using System.Collections.Generic;

namespace Twitter.Connector
{
    /// <summary>
    /// One named value of a record.
    /// </summary>
    internal sealed class ItemAttribute
    {
        public string Name;
        public string Value;

        public ItemAttribute(string name, string value)
        {
            Name = name;
            Value = value;
        }
    }

    /// <summary>
    /// A record: an ordered list of named values, where one name may occur several times (a
    /// multi-valued input such as aggregatexpaths). Names compare without regard to case.
    /// </summary>
    internal partial class Item
    {
        protected readonly List<ItemAttribute> attributes = new List<ItemAttribute>();

        public Item()
        {
        }

        /// <summary>A record of positional values under the names of a column map (name to position).</summary>
        public Item(string prefix, PositionalRow row)
        {
            foreach (string name in row.Map.Keys)
            {
                int position = (int)row.Map.Get(name);
                object value = position < row.Values.Count() ? row.Values.Get(position) : null;
                if (value != null)
                    attributes.Add(new ItemAttribute(prefix + name, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)));
            }
        }

        /// <summary>The number of values held under name.</summary>
        public int CountValues(string name)
        {
            int count = 0;
            foreach (ItemAttribute a in attributes)
                if (string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
                    count++;
            return count;
        }

        /// <summary>A copy of all values, in order.</summary>
        public ItemAttribute[] GetAttributes()
        {
            List<ItemAttribute> copy = new List<ItemAttribute>();
            foreach (ItemAttribute a in attributes)
                copy.Add(new ItemAttribute(a.Name, a.Value));
            return copy.ToArray();
        }

        /// <summary>
        /// The first value under name, or "" when there is none (null for a named item of a
        /// script context, as its callers test); "name#n" is the n-th value (1-based).
        /// </summary>
        public string GetValue(string name)
        {
            int hash = name.LastIndexOf('#');
            int n;
            string value = hash > 0 && int.TryParse(name.Substring(hash + 1), out n) && n > 0
                ? Find(name.Substring(0, hash), n - 1)
                : Find(name, 0);
            return value ?? (ContextName == null ? "" : null);
        }

        /// <summary>Adds every given value, replacing values of the same names.</summary>
        public void SetAttributes(ItemAttribute[] values)
        {
            foreach (ItemAttribute a in values)
                Remove(a.Name);
            foreach (ItemAttribute a in values)
                attributes.Add(new ItemAttribute(a.Name, a.Value));
        }

        protected string Find(string name, int index)
        {
            int seen = 0;
            foreach (ItemAttribute a in attributes)
            {
                if (string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
                {
                    if (seen == index)
                        return a.Value;
                    seen++;
                }
            }
            return null;
        }

        protected void Remove(string name)
        {
            attributes.RemoveAll(a => string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>
    /// The record that operations read their inputs from and write their outputs to. A name that
    /// ends in '#' adds one more value under the name without it; any other name replaces the
    /// values held under it, and a null value removes them.
    /// </summary>
    internal class ExecutionContext2 : Item
    {
        public string Get(string name)
        {
            return GetValue(name);
        }

        /// <summary>The value at index under name, or null.</summary>
        public string FindValue(string name, int index)
        {
            return Find(name, index);
        }

        public void SetValue(string name, string value)
        {
            if (name.EndsWith("#"))
            {
                if (value != null)
                    attributes.Add(new ItemAttribute(name.Substring(0, name.Length - 1), value));
                return;
            }
            int at = attributes.FindIndex(a => string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase));
            Remove(name);
            if (value == null)
                return;
            if (at < 0 || at > attributes.Count)
                attributes.Add(new ItemAttribute(name, value));
            else
                attributes.Insert(at, new ItemAttribute(name, value));
        }

        public void Set(string name, string value)
        {
            SetValue(name, value);
        }

        /// <summary>Removes the values under name; null removes every value.</summary>
        public void RemoveValues(string name)
        {
            if (name == null)
                attributes.Clear();
            else
                Remove(name);
        }

        /// <summary>The distinct names, in order of first occurrence.</summary>
        public string[] GetNames()
        {
            List<string> names = new List<string>();
            foreach (ItemAttribute a in attributes)
            {
                bool seen = false;
                foreach (string n in names)
                    if (string.Equals(n, a.Name, StringComparison.OrdinalIgnoreCase)) { seen = true; break; }
                if (!seen)
                    names.Add(a.Name);
            }
            return names.ToArray();
        }
    }

    /// <summary>
    /// The records the operation context hands out; B gives the record as a plain Item.
    /// </summary>
    internal class RecordAdapter : ExecutionContext2
    {
        public RecordAdapter()
        {
        }

        /// <summary>A record with the values of another.</summary>
        public RecordAdapter(Item item, bool readOnly)
        {
            SetAttributes(item.GetAttributes());
        }
        public Item B()
        {
            return this;
        }
    }
}

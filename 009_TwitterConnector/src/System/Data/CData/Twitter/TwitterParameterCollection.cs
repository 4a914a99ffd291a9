/*
 * Keeps a command's parameters in a list, in the order they were added. Name lookups strip a
 * leading '@' on both sides and compare without regard to case, so "@ID", "id" and "Id" find the
 * same parameter. The first match in list order wins. The typed indexers and Add overloads build
 * TwitterParameter objects and go through the same list as the DbParameterCollection overrides.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// The parameters of a TwitterCommand. Names match without regard to case, with or without
    /// their '@'.
    /// </summary>
    public class TwitterParameterCollection : DbParameterCollection
    {
        private readonly List<TwitterParameter> items = new List<TwitterParameter>();
        /// <summary>
        /// Returned by SyncRoot for callers that lock; the collection itself takes no locks.
        /// </summary>
        private readonly object syncRoot = new object();

        public override int Count { get { return items.Count; } }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }
        public override object SyncRoot { get { return syncRoot; } }

        /// <summary>
        /// Reading a missing name throws IndexOutOfRangeException; writing one adds the value.
        /// </summary>
        public new TwitterParameter this[string name]
        {
            get { return (TwitterParameter)GetParameter(name); }
            set { SetParameter(name, value); }
        }

        public new TwitterParameter this[int index]
        {
            get { return items[index]; }
            set { items[index] = value; }
        }

        public override int Add(object value)
        {
            // Throws InvalidCastException for anything that is not a TwitterParameter; returns the
            // new parameter's index.
            items.Add((TwitterParameter)value);
            return items.Count - 1;
        }

        public TwitterParameter Add(TwitterParameter parameter)
        {
            items.Add(parameter);
            return parameter;
        }

        /// <summary>
        /// The name gets its '@' from TwitterParameter's ParameterName setter.
        /// </summary>
        public TwitterParameter Add(string name) { return Add(new TwitterParameter(name)); }
        public TwitterParameter Add(string name, string sourceColumn) { return Add(new TwitterParameter(name) { SourceColumn = sourceColumn }); }
        public TwitterParameter Add(string name, object value) { return Add(new TwitterParameter(name, value)); }
        /// <summary>
        /// The same as Add(string, object); the DbType is inferred from the value.
        /// </summary>
        public TwitterParameter AddWithValue(string name, object value) { return Add(new TwitterParameter(name, value)); }
        public TwitterParameter Add(string name, DbType dbType) { return Add(new TwitterParameter(name, dbType)); }
        public TwitterParameter Add(string name, DbType dbType, int size) { return Add(new TwitterParameter(name, dbType, size)); }
        public TwitterParameter Add(string name, DbType dbType, int size, string sourceColumn) { return Add(new TwitterParameter(name, dbType, size, sourceColumn)); }

        public override void AddRange(Array values)
        {
            // Each element goes through Add(object), so an element that is not a TwitterParameter
            // throws after the earlier ones have been added.
            foreach (object value in values)
                Add(value);
        }

        public override void Clear() { items.Clear(); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        /// <summary>
        /// The as-cast turns anything but a TwitterParameter into null, which is then looked up.
        /// </summary>
        public override bool Contains(object value) { return items.Contains(value as TwitterParameter); }
        public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }

        public override int IndexOf(string parameterName)
        {
            // A null name never matches, because stored names are never null, so -1 is returned.
            string name = TwitterParameter.IsParam(parameterName) ? parameterName.Substring(1) : parameterName;
            for (int i = 0; i < items.Count; i++)
                if (string.Equals(items[i].GetUnprefixedName(), name, StringComparison.OrdinalIgnoreCase))
                    return i;
            return -1;
        }

        public override int IndexOf(object value) { return items.IndexOf(value as TwitterParameter); }
        public override void Insert(int index, object value) { items.Insert(index, (TwitterParameter)value); }
        public override void Remove(object value) { items.Remove(value as TwitterParameter); }

        public override void RemoveAt(string parameterName)
        {
            int i = IndexOf(parameterName);
            // Unlike Remove(object), which ignores a missing item, a missing name throws here.
            if (i < 0)
                throw new IndexOutOfRangeException("No parameter named " + parameterName + ".");
            items.RemoveAt(i);
        }

        public override void RemoveAt(int index) { items.RemoveAt(index); }

        protected override DbParameter GetParameter(int index) { return items[index]; }

        protected override DbParameter GetParameter(string parameterName)
        {
            int i = IndexOf(parameterName);
            if (i < 0)
                throw new IndexOutOfRangeException("No parameter named " + parameterName + ".");
            return items[i];
        }

        protected override void SetParameter(int index, DbParameter value) { items[index] = (TwitterParameter)value; }

        protected override void SetParameter(string parameterName, DbParameter value)
        {
            int i = IndexOf(parameterName);
            // A missing name adds the value under its own ParameterName, not parameterName; Add
            // checks for no duplicates.
            if (i < 0)
                Add(value);
            else
                items[i] = (TwitterParameter)value;
        }
    }
}

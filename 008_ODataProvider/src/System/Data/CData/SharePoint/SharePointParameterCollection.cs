/*
 * Keeps a command's parameters in insertion order in a plain list and finds them by name through
 * IndexOf. IndexOf strips any leading '@' and compares the bare names ordinally without regard to
 * case. Every name-based member (the string indexer, Contains, RemoveAt, GetParameter and
 * SetParameter) goes through IndexOf and so acts on the first match. Add does not check names, so
 * duplicates can be stored. Reading or removing by an unknown name throws, while setting by an
 * unknown name appends.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// The parameters of a SharePointCommand. Names match without regard to case, with or without
    /// their '@'.
    /// </summary>
    public class SharePointParameterCollection : DbParameterCollection
    {
        private readonly List<SharePointParameter> items = new List<SharePointParameter>();
        /// <summary>
        /// Handed out as SyncRoot for callers to lock on. The collection itself takes no lock and
        /// reports IsSynchronized as false.
        /// </summary>
        private readonly object syncRoot = new object();

        public override int Count { get { return items.Count; } }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }
        public override object SyncRoot { get { return syncRoot; } }

        public new SharePointParameter this[string name]
        {
            get { return (SharePointParameter)GetParameter(name); }
            // Goes through SetParameter, so a name that matches nothing appends the given
            // parameter rather than throwing.
            set { SetParameter(name, value); }
        }

        public new SharePointParameter this[int index]
        {
            get { return items[index]; }
            set { items[index] = value; }
        }

        public override int Add(object value)
        {
            // The cast throws InvalidCastException for any other object type. The returned index
            // is the position the item takes at the end of the list.
            items.Add((SharePointParameter)value);
            return items.Count - 1;
        }

        public SharePointParameter Add(SharePointParameter parameter)
        {
            items.Add(parameter);
            return parameter;
        }

        public SharePointParameter Add(string name) { return Add(new SharePointParameter(name)); }
        public SharePointParameter Add(string name, string sourceColumn) { return Add(new SharePointParameter(name) { SourceColumn = sourceColumn }); }
        public SharePointParameter Add(string name, object value) { return Add(new SharePointParameter(name, value)); }
        public SharePointParameter AddWithValue(string name, object value) { return Add(new SharePointParameter(name, value)); }
        public SharePointParameter Add(string name, DbType dbType) { return Add(new SharePointParameter(name, dbType)); }
        public SharePointParameter Add(string name, DbType dbType, int size) { return Add(new SharePointParameter(name, dbType, size)); }
        public SharePointParameter Add(string name, DbType dbType, int size, string sourceColumn) { return Add(new SharePointParameter(name, dbType, size, sourceColumn)); }

        public override void AddRange(Array values)
        {
            foreach (object value in values)
                Add(value);
        }

        public override void Clear() { items.Clear(); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        /// <summary>
        /// The as-cast turns any object that is not a SharePointParameter into null, so searching
        /// for one returns false unless a null entry is stored.
        /// </summary>
        public override bool Contains(object value) { return items.Contains(value as SharePointParameter); }
        public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }

        public override int IndexOf(string parameterName)
        {
            // Both sides are compared bare, so a search for "@ID" or "id" finds a parameter stored
            // as "@Id". A null name stays null and matches no stored name, giving -1.
            string name = SharePointParameter.IsParam(parameterName) ? parameterName.Substring(1) : parameterName;
            for (int i = 0; i < items.Count; i++)
                if (string.Equals(items[i].GetParameterName(), name, StringComparison.OrdinalIgnoreCase))
                    return i;
            return -1;
        }

        public override int IndexOf(object value) { return items.IndexOf(value as SharePointParameter); }
        public override void Insert(int index, object value) { items.Insert(index, (SharePointParameter)value); }
        public override void Remove(object value) { items.Remove(value as SharePointParameter); }

        public override void RemoveAt(string parameterName)
        {
            int i = IndexOf(parameterName);
            // Unlike RemoveAt(int), an unknown name raises IndexOutOfRangeException with the name
            // in its message.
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

        /// <summary>
        /// The cast means only SharePointParameter objects can be stored; any other DbParameter
        /// throws InvalidCastException.
        /// </summary>
        protected override void SetParameter(int index, DbParameter value) { items[index] = (SharePointParameter)value; }

        protected override void SetParameter(string parameterName, DbParameter value)
        {
            // A match replaces the entry in place and keeps its position. With no match, value is
            // appended as it is and keeps its own ParameterName, which need not equal the name
            // that was looked up.
            int i = IndexOf(parameterName);
            if (i < 0)
                Add(value);
            else
                items[i] = (SharePointParameter)value;
        }
    }
}

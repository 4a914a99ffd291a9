/*
 * Defines the RSS provider's ADO.NET parameter type and the list-backed collection that commands
 * use to hold parameters. Entries are found by position or by name. Names are matched ignoring
 * case and any leading '@', so "@id" and "Id" find the same entry. Through its untyped members the
 * collection accepts only RSSParameter objects, and a named lookup that finds nothing throws.
 */
namespace System.Data.CData.RSS
{
    using System.Collections;
    using System.Collections.Generic;
    using System.Data.Common;

    /// <summary>A named value of a command (@name).</summary>
    public class RSSParameter : DbParameter, ICloneable
    {
        /// <summary>
        /// Never null: the ParameterName setter stores an empty string in place of null, and
        /// sourceColumn follows the same rule through SourceColumn.
        /// </summary>
        private string name = "";
        private string sourceColumn = "";
        private object value;
        /// <summary>
        /// String is the type when none is given, and ResetDbType puts it back.
        /// </summary>
        private DbType dbType = DbType.String;

        public RSSParameter() { }

        public RSSParameter(string parameterName, object value)
        {
            ParameterName = parameterName;
            this.value = value;
        }

        /// <summary>
        /// Value stays null here; only the name and type are set.
        /// </summary>
        public RSSParameter(string parameterName, DbType dbType)
        {
            ParameterName = parameterName;
            this.dbType = dbType;
        }

        public override DbType DbType
        {
            get { return dbType; }
            set { dbType = value; }
        }

        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;

        public override bool IsNullable { get; set; } = true;

        public override string ParameterName
        {
            get { return name; }
            set { name = value ?? ""; }
        }

        public override int Size { get; set; }

        public override string SourceColumn
        {
            get { return sourceColumn; }
            set { sourceColumn = value ?? ""; }
        }

        public override bool SourceColumnNullMapping { get; set; }

        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;

        public override object Value
        {
            get { return value; }
            set { this.value = value; }
        }

        public override void ResetDbType() { dbType = DbType.String; }

        /// <summary>
        /// The clone gets the same Value object and copies type, direction, size and source column.
        /// IsNullable, SourceVersion and SourceColumnNullMapping start again from their defaults.
        /// </summary>
        public object Clone() => new RSSParameter(name, value) { dbType = dbType, Direction = Direction, Size = Size, SourceColumn = sourceColumn };

        public override string ToString() => name;
    }

    /// <summary>The parameters of a command, by position or by name (with or without '@').</summary>
    public class RSSParameterCollection : DbParameterCollection
    {
        /// <summary>
        /// Names are not checked for duplicates, so several entries may share a name. Named lookups
        /// then act on the first of them.
        /// </summary>
        private readonly List<RSSParameter> items = new List<RSSParameter>();
        private readonly object syncRoot = new object();

        public override int Count => items.Count;
        public override object SyncRoot => syncRoot;
        public override bool IsFixedSize => false;
        public override bool IsReadOnly => false;
        public override bool IsSynchronized => false;

        public new RSSParameter this[int index]
        {
            get { return items[index]; }
            set { items[index] = value; }
        }

        public new RSSParameter this[string parameterName]
        {
            get { return (RSSParameter)GetParameter(parameterName); }
            set { SetParameter(parameterName, value); }
        }

        /// <summary>
        /// The typed Add stores the argument directly and does not go through Cast, unlike
        /// Add(object) and Insert.
        /// </summary>
        public RSSParameter Add(RSSParameter parameter)
        {
            items.Add(parameter);
            return parameter;
        }

        public RSSParameter Add(string parameterName, object value) => Add(new RSSParameter(parameterName, value));

        public RSSParameter AddWithValue(string parameterName, object value) => Add(parameterName, value);

        /// <summary>
        /// Returns the new entry's index, which is Count - 1 after the add. A null value, or one
        /// that is not an RSSParameter, throws InvalidCastException.
        /// </summary>
        public override int Add(object value)
        {
            items.Add(Cast(value));
            return items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            // Values are added one at a time, so a bad element stops the loop and the elements
            // before it stay added.
            foreach (object v in values) Add(v);
        }

        public override void Clear() => items.Clear();

        public override bool Contains(object value) => items.Contains(value as RSSParameter);

        public override bool Contains(string value) => IndexOf(value) >= 0;

        public override void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);

        public override IEnumerator GetEnumerator() => items.GetEnumerator();

        public override int IndexOf(object value) => items.IndexOf(value as RSSParameter);

        public override int IndexOf(string parameterName)
        {
            string bare = Bare(parameterName);
            return items.FindIndex(p => string.Equals(Bare(p.ParameterName), bare, StringComparison.OrdinalIgnoreCase));
        }

        public override void Insert(int index, object value) => items.Insert(index, Cast(value));

        public override void Remove(object value) => items.Remove(value as RSSParameter);

        public override void RemoveAt(int index) => items.RemoveAt(index);

        public override void RemoveAt(string parameterName) => items.RemoveAt(Index(parameterName));

        protected override DbParameter GetParameter(int index) => items[index];

        protected override DbParameter GetParameter(string parameterName) => items[Index(parameterName)];

        protected override void SetParameter(int index, DbParameter value) => items[index] = Cast(value);

        protected override void SetParameter(string parameterName, DbParameter value) => items[Index(parameterName)] = Cast(value);

        /// <summary>
        /// Named get, set and RemoveAt go through this method and throw IndexOutOfRangeException
        /// for an absent name, while IndexOf returns -1 instead.
        /// </summary>
        private int Index(string parameterName)
        {
            int i = IndexOf(parameterName);
            if (i < 0) throw new IndexOutOfRangeException("Parameter not found: " + parameterName + ".");
            return i;
        }

        /// <summary>
        /// Removes every leading '@' and turns null into an empty string.
        /// </summary>
        private static string Bare(string name) => name == null ? "" : name.TrimStart('@');

        private static RSSParameter Cast(object value)
        {
            RSSParameter p = value as RSSParameter;
            if (p == null) throw new InvalidCastException("The collection takes RSSParameter objects only.");
            return p;
        }
    }
}

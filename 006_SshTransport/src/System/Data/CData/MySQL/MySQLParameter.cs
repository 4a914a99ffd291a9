/*
 * Holds command parameters and finds them by name. A parameter infers its DbType from each new
 * Value until a type is set explicitly, and ResetDbType returns it to inference. The collection is
 * a plain list. Lookups by name strip one leading '@' from both sides and ignore case, and the
 * first match wins. Lookups that must find a parameter throw IndexOutOfRangeException instead of
 * returning -1.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// A parameter of a MySQLCommand; its name may be written with or without a leading '@'.
	/// </summary>
	public class MySQLParameter : DbParameter, IDbDataParameter, ICloneable
	{
		/// <summary>
		/// The setters keep this and sourceColumn non-null, storing "" for null.
		/// </summary>
		private string name = "";
		private object value;
		private DbType dbType = DbType.Object;
		/// <summary>
		/// True once DbType is assigned; while it is false, each Value assignment infers dbType
		/// again.
		/// </summary>
		private bool dbTypeSet;
		private ParameterDirection direction = ParameterDirection.Input;
		private bool nullable;
		private int size;
		private string sourceColumn = "";
		private bool sourceColumnNullMapping;
		private DataRowVersion sourceVersion = DataRowVersion.Current;

		public MySQLParameter() { }
		public MySQLParameter(string name, object value) { ParameterName = name; Value = value; }
		public MySQLParameter(string name, DbType type) { ParameterName = name; DbType = type; }
		public MySQLParameter(string name, DbType type, string sourceColumn) : this(name, type) { SourceColumn = sourceColumn; }

		public override string ParameterName { get { return name; } set { name = value ?? ""; } }

		/// <summary>The name without a leading '@'.</summary>
		internal string GetUnprefixedName() { return name.StartsWith("@") ? name.Substring(1) : name; }

		public override object Value
		{
			get { return value; }
			set
			{
				this.value = value;
				// Setting 5 makes DbType Int32, and then setting "x" makes it String, unless
				// DbType was assigned, which fixes it.
				if (!dbTypeSet) dbType = InferType(value);
			}
		}

		public override DbType DbType { get { return dbType; } set { dbType = value; dbTypeSet = true; } }
		public override ParameterDirection Direction { get { return direction; } set { direction = value; } }
		public override bool IsNullable { get { return nullable; } set { nullable = value; } }
		public override int Size { get { return size; } set { size = value; } }
		public override string SourceColumn { get { return sourceColumn; } set { sourceColumn = value ?? ""; } }
		public override bool SourceColumnNullMapping { get { return sourceColumnNullMapping; } set { sourceColumnNullMapping = value; } }
		public override DataRowVersion SourceVersion { get { return sourceVersion; } set { sourceVersion = value; } }

		/// <summary>
		/// Clears the explicit type and infers again from the current value.
		/// </summary>
		public override void ResetDbType() { dbTypeSet = false; dbType = InferType(value); }

		private static DbType InferType(object value)
		{
			// Null and DBNull give Object, so a parameter set to null keeps no earlier inferred
			// type.
			if (value == null || value == DBNull.Value) return DbType.Object;
			// Only the listed type codes map directly; others, such as Char, fall through to the
			// checks below.
			switch (Type.GetTypeCode(value.GetType()))
			{
				case TypeCode.Boolean: return DbType.Boolean;
				case TypeCode.Byte: return DbType.Byte;
				case TypeCode.SByte: return DbType.SByte;
				case TypeCode.Int16: return DbType.Int16;
				case TypeCode.Int32: return DbType.Int32;
				case TypeCode.Int64: return DbType.Int64;
				case TypeCode.UInt16: return DbType.UInt16;
				case TypeCode.UInt32: return DbType.UInt32;
				case TypeCode.UInt64: return DbType.UInt64;
				case TypeCode.Single: return DbType.Single;
				case TypeCode.Double: return DbType.Double;
				case TypeCode.Decimal: return DbType.Decimal;
				case TypeCode.DateTime: return DbType.DateTime;
				case TypeCode.String: return DbType.String;
			}
			// byte[], TimeSpan and Guid have TypeCode.Object, so they are recognised by a type
			// test; anything else is Object.
			if (value is byte[]) return DbType.Binary;
			if (value is TimeSpan) return DbType.Time;
			if (value is Guid) return DbType.Guid;
			return DbType.Object;
		}

		public MySQLParameter Clone()
		{
			// MemberwiseClone is shallow: the copy shares the same Value object, for example the
			// same byte[] array.
			MySQLParameter copy = (MySQLParameter)MemberwiseClone();
			return copy;
		}

		object ICloneable.Clone() { return Clone(); }

		public override string ToString() { return name; }
	}

	/// <summary>
	/// The parameters of a MySQLCommand, found by name with or without the leading '@'.
	/// </summary>
	public class MySQLParameterCollection : DbParameterCollection
	{
		private readonly List<MySQLParameter> items = new List<MySQLParameter>();
		private readonly object syncRoot = new object();

		/// <summary>
		/// Adds without checking names, so duplicates are allowed and a name lookup finds the
		/// earliest one.
		/// </summary>
		public MySQLParameter Add(MySQLParameter parameter) { items.Add(parameter); return parameter; }
		public MySQLParameter Add(string name, object value) { return Add(new MySQLParameter(name, value)); }
		public MySQLParameter AddWithValue(string name, object value) { return Add(new MySQLParameter(name, value)); }
		public MySQLParameter Add(string name, DbType type) { return Add(new MySQLParameter(name, type)); }

		public new MySQLParameter this[int index] { get { return items[index]; } set { items[index] = value; } }
		public new MySQLParameter this[string name] { get { return items[IndexOfChecked(name)]; } set { items[IndexOfChecked(name)] = value; } }

		/// <summary>
		/// Used by every name-based indexer, getter, setter and RemoveAt, so a missing name throws
		/// instead of indexing with -1.
		/// </summary>
		private int IndexOfChecked(string name)
		{
			int index = IndexOf(name);
			if (index < 0) throw new IndexOutOfRangeException("The parameter '" + name + "' could not be found.");
			return index;
		}

		/// <summary>
		/// Removes one leading '@'; null stays null and so matches no parameter, whose names are
		/// never null.
		/// </summary>
		private static string Bare(string name) { return name != null && name.StartsWith("@") ? name.Substring(1) : name; }

		/// <summary>
		/// The cast throws InvalidCastException for any other object; the returned index is the new
		/// last position.
		/// </summary>
		public override int Add(object value) { items.Add((MySQLParameter)value); return items.Count - 1; }
		public override void AddRange(Array values) { foreach (object v in values) Add(v); }
		public override void Clear() { items.Clear(); }
		/// <summary>
		/// Contains(object) and IndexOf(object) use as, so an object of another type gives false or
		/// -1 rather than throwing.
		/// </summary>
		public override bool Contains(object value) { return items.Contains(value as MySQLParameter); }
		public override bool Contains(string value) { return IndexOf(value) >= 0; }
		public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
		public override int Count { get { return items.Count; } }
		public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }
		public override int IndexOf(object value) { return items.IndexOf(value as MySQLParameter); }

		public override int IndexOf(string parameterName)
		{
			for (int i = 0; i < items.Count; i++)
			{
				// "@ID" and "id" match here, since both sides lose their '@' and case is ignored.
				if (string.Equals(Bare(items[i].ParameterName), Bare(parameterName), StringComparison.OrdinalIgnoreCase)) return i;
			}
			return -1;
		}

		public override void Insert(int index, object value) { items.Insert(index, (MySQLParameter)value); }
		public override bool IsFixedSize { get { return false; } }
		public override bool IsReadOnly { get { return false; } }
		public override bool IsSynchronized { get { return false; } }
		public override void Remove(object value) { items.Remove((MySQLParameter)value); }
		public override void RemoveAt(int index) { items.RemoveAt(index); }
		public override void RemoveAt(string parameterName) { items.RemoveAt(IndexOfChecked(parameterName)); }
		/// <summary>
		/// The collection never locks on this object itself; it is there for callers that
		/// synchronize access.
		/// </summary>
		public override object SyncRoot { get { return syncRoot; } }

		protected override DbParameter GetParameter(int index) { return items[index]; }
		protected override DbParameter GetParameter(string parameterName) { return items[IndexOfChecked(parameterName)]; }
		protected override void SetParameter(int index, DbParameter value) { items[index] = (MySQLParameter)value; }
		protected override void SetParameter(string parameterName, DbParameter value) { items[IndexOfChecked(parameterName)] = (MySQLParameter)value; }
	}
}

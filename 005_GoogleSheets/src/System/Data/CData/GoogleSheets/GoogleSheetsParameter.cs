/*
 * Holds command parameters for the sheets provider and converts them into the engine's
 * QueryParameter form. A GoogleSheetsParameter keeps its settings in plain fields and infers its
 * DbType from each non-null value assigned to it. GoogleSheetsParameterCollection keeps parameters
 * in a list in insertion order and finds them by name, ignoring case and any leading '@'. Before
 * execution, ToQueryParameters converts each parameter in list order, mapping its direction to an
 * engine mode and DBNull to null.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace System.Data.CData.GoogleSheets {
  /// <summary>A parameter of a GoogleSheetsCommand (@name in the text).</summary>
  public class GoogleSheetsParameter : DbParameter, IDataParameter, IDbDataParameter, ICloneable {
    /// <summary>
    /// Never null, because the ParameterName setter turns null into an empty string; name lookups
    /// rely on this when they call TrimStart.
    /// </summary>
    private string name = "";
    private object value;
    /// <summary>
    /// Starts as String and is replaced by the Value setter whenever a non-null, non-DBNull value
    /// arrives; ResetDbType restores this default.
    /// </summary>
    private DbType dbType = DbType.String;
    private ParameterDirection direction = ParameterDirection.Input;
    private bool nullable = true;
    private int size;
    private string sourceColumn = "";
    private bool sourceColumnNullMapping;
    private DataRowVersion sourceVersion = DataRowVersion.Current;

    public GoogleSheetsParameter() { }
    public GoogleSheetsParameter(string name, object value) { ParameterName = name; Value = value; }
    /// <summary>
    /// DbType is set explicitly here, but a later assignment to Value replaces it with the type
    /// inferred from that value.
    /// </summary>
    public GoogleSheetsParameter(string name, DbType type) { ParameterName = name; DbType = type; }

    public override DbType DbType { get { return dbType; } set { dbType = value; } }
    public override ParameterDirection Direction { get { return direction; } set { direction = value; } }
    public override bool IsNullable { get { return nullable; } set { nullable = value; } }
    public override string ParameterName { get { return name; } set { name = value ?? ""; } }
    public override int Size { get { return size; } set { size = value; } }
    public override string SourceColumn { get { return sourceColumn; } set { sourceColumn = value ?? ""; } }
    public override bool SourceColumnNullMapping { get { return sourceColumnNullMapping; } set { sourceColumnNullMapping = value; } }
    public override DataRowVersion SourceVersion { get { return sourceVersion; } set { sourceVersion = value; } }

    public override object Value {
      get { return value; }
      set {
        this.value = value;
        // Because the type is inferred from the value's runtime type, a DbType set before Value is
        // overwritten. Null and DBNull keep the previous DbType, so clearing a value does not
        // reset the type.
        if (value != null && value != DBNull.Value) dbType = global::EvdeFen.Sql.Data.ToDbType(value.GetType());
      }
    }

    public override void ResetDbType() { dbType = DbType.String; }

    public GoogleSheetsParameter Clone() {
      // MemberwiseClone makes a shallow copy, so the clone holds the same Value object as the
      // original, while later changes to the clone's own fields do not affect the original.
      GoogleSheetsParameter copy = (GoogleSheetsParameter)MemberwiseClone();
      return copy;
    }

    object ICloneable.Clone() { return Clone(); }

    /// <summary>The engine's form of the parameter (the name without its '@').</summary>
    internal QueryParameter ToQueryParameter() {
      // Output, InputOutput and ReturnValue map to their engine modes; Input and any other value
      // fall through to INPUT.
      int mode = direction == ParameterDirection.Output ? QueryParameter.OUTPUT : direction == ParameterDirection.InputOutput ? QueryParameter.INPUT_OUTPUT : direction == ParameterDirection.ReturnValue ? QueryParameter.RETURN_VALUE : QueryParameter.INPUT;
      // TrimStart removes every leading '@', so '@@x' becomes 'x'. The data type is sent as not
      // specified, so DbType does not reach the engine, and DBNull is passed as null.
      return new QueryParameter(name.TrimStart('@'), ColumnInfo.DATA_TYPE_NOT_SPECIFIED, mode, value == DBNull.Value ? null : value);
    }
  }

  /// <summary>The parameters of a GoogleSheetsCommand, by position and by name (with or without '@').</summary>
  public class GoogleSheetsParameterCollection : DbParameterCollection {
    /// <summary>
    /// Duplicates are not rejected. A name lookup returns the first match, so a later parameter
    /// with the same name can be reached only by index.
    /// </summary>
    private readonly List<GoogleSheetsParameter> items = new List<GoogleSheetsParameter>();
    private readonly object syncRoot = new object();

    public new GoogleSheetsParameter this[int index] { get { return items[index]; } set { items[index] = value; } }
    public new GoogleSheetsParameter this[string name] { get { return items[IndexOfName(name)]; } set { items[IndexOfName(name)] = value; } }

    public override int Count { get { return items.Count; } }
    public override object SyncRoot { get { return syncRoot; } }
    public override bool IsFixedSize { get { return false; } }
    public override bool IsReadOnly { get { return false; } }
    public override bool IsSynchronized { get { return false; } }

    public GoogleSheetsParameter Add(GoogleSheetsParameter parameter) { items.Add(parameter); return parameter; }
    public GoogleSheetsParameter Add(string name, object value) { return Add(new GoogleSheetsParameter(name, value)); }
    public GoogleSheetsParameter AddWithValue(string name, object value) { return Add(name, value); }
    /// <summary>
    /// The cast throws InvalidCastException for any object that is not a GoogleSheetsParameter. The
    /// returned index is the new last position.
    /// </summary>
    public override int Add(object value) { items.Add((GoogleSheetsParameter)value); return items.Count - 1; }
    public override void AddRange(Array values) { foreach (object value in values) Add(value); }
    public override void Clear() { items.Clear(); }
    /// <summary>
    /// An object of another type becomes null through 'as', so it matches only if a null entry was
    /// stored.
    /// </summary>
    public override bool Contains(object value) { return items.Contains(value as GoogleSheetsParameter); }
    public override bool Contains(string value) { return IndexOf(value) >= 0; }
    public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
    public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    public override int IndexOf(object value) { return items.IndexOf(value as GoogleSheetsParameter); }

    public override int IndexOf(string parameterName) {
      // Both sides drop leading '@' and are compared ordinally, ignoring case, so '@ID' finds a
      // parameter named 'id'. A null name matches nothing, because stored names are never null.
      string wanted = parameterName == null ? null : parameterName.TrimStart('@');
      for (int i = 0; i < items.Count; i++) if (string.Equals(items[i].ParameterName.TrimStart('@'), wanted, StringComparison.OrdinalIgnoreCase)) return i;
      return -1;
    }

    public override void Insert(int index, object value) { items.Insert(index, (GoogleSheetsParameter)value); }
    public override void Remove(object value) { items.Remove(value as GoogleSheetsParameter); }
    public override void RemoveAt(int index) { items.RemoveAt(index); }
    public override void RemoveAt(string parameterName) { items.RemoveAt(IndexOfName(parameterName)); }

    protected override DbParameter GetParameter(int index) { return items[index]; }
    protected override DbParameter GetParameter(string parameterName) { return items[IndexOfName(parameterName)]; }
    protected override void SetParameter(int index, DbParameter value) { items[index] = (GoogleSheetsParameter)value; }
    protected override void SetParameter(string parameterName, DbParameter value) { items[IndexOfName(parameterName)] = (GoogleSheetsParameter)value; }

    private int IndexOfName(string name) {
      int index = IndexOf(name);
      // The name indexers, RemoveAt(string) and Get/SetParameter(string) all go through here, so
      // an unknown name throws instead of yielding -1.
      if (index < 0) throw new IndexOutOfRangeException("The parameter " + name + " is not in the collection.");
      return index;
    }

    internal QueryParameterCollection ToQueryParameters() {
      QueryParameterCollection result = new QueryParameterCollection();
      foreach (GoogleSheetsParameter parameter in items) result.Add(parameter.ToQueryParameter());
      return result;
    }
  }
}

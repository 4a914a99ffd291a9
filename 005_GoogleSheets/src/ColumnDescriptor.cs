/*
 * Holds the metadata of one column as public fields with matching getters, plus a private map of
 * extra entries that only SetExtra writes to. A new descriptor carries the given name, a DataType
 * of "string", empty strings, false flags and an Ordinal of -1 until callers assign other values.
 */
namespace GoogleSheets
{
  internal class ColumnDescriptor
  {
    #region Members

    public bool IsKey = false;
    public bool IsReadOnly = false;
    public bool IsSearchable = false;
    public bool IsRequired = false;
    public string Name = "";
    public string DataType = "string";
    public string Label = "";
    public bool IsHidden = false;
    public string DefaultValue = "";
    public string Description = "";
    public string Format = "";
    public string Alias = "";
    public string Value = "";
    /// <summary>
    /// Stays -1 until a caller assigns a position, so any real position of 0 or more differs from
    /// this default.
    /// </summary>
    public int Ordinal = -1;
    /// <summary>
    /// Created with the descriptor; GetExtras returns this same instance, so entries added through
    /// SetExtra appear in later reads of it.
    /// </summary>
    private ObjectMap extras = new ObjectMap();

    #endregion //Members

    public ColumnDescriptor(string name)
    {
      Name = name;
    }

    #region Methods

    public string GetAlias()
    {
      return Alias;
    }

    public bool HasKeyFlag()
    {
      bool isKey = this.IsKey;
      return isKey;
    }

    public bool HasReadOnlyFlag()
    {
      return IsReadOnly;
    }

    public bool HasSearchableFlag()
    {
      return IsSearchable;
    }

    public string GetValue()
    {
      return Value;
    }

    public bool HasRequiredFlag()
    {
      return IsRequired;
    }

    public string GetName()
    {
      return Name;
    }

    public string GetDataType()
    {
      return DataType;
    }

    public string GetLabel()
    {
      return Label;
    }

    public bool IsHiddenFlag()
    {
      return IsHidden;
    }

    public string GetDefaultValue()
    {
      return DefaultValue;
    }

    public string GetDescription()
    {
      return Description;
    }

    public string GetFormat()
    {
      string format = this.Format;
      return format;
    }

    public int GetOrdinal()
    {
      return Ordinal;
    }

    public ObjectMap GetExtras()
    {
      return extras;
    }

    public void SetExtra(string key, string value)
    {
      // Recreates the map when extras is null, so the write below always has a map to go into.
      bool hasExtras = !(extras == null);

      if (!hasExtras)
      {
        extras = new ObjectMap();
      }

      extras.p(key, value);
    }
    #endregion //Methods
  }
}

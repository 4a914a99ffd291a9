namespace GoogleSheets
{
  /// <summary>
  /// Holds the metadata for one column. The extras map is created again if it has been set to null.
  /// </summary>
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
    /// A value of -1 means no position has been assigned.
    /// </summary>
    public int Ordinal = -1;
    private ObjectMap extras = new ObjectMap();

    #endregion //Members

    public ColumnDescriptor(string name)
    {
      Name = name;
    }

    #region Methods

    public string GetAlias()
    {
      string alias = Alias;
      return alias;
    }

    public bool HasKeyFlag()
    {
      bool isKey = this.IsKey;
      return isKey;
    }

    public bool HasReadOnlyFlag()
    {
      bool isReadOnly = IsReadOnly;
      return isReadOnly;
    }

    public bool HasSearchableFlag()
    {
      bool isSearchable = IsSearchable;
      return isSearchable;
    }

    public string GetValue()
    {
      string value = Value;
      return value;
    }

    public bool HasRequiredFlag()
    {
      bool isRequired = IsRequired;
      return isRequired;
    }

    public string GetName()
    {
      string name = Name;
      return name;
    }

    public string GetDataType()
    {
      string dataType = DataType;
      return dataType;
    }

    public string GetLabel()
    {
      string label = Label;
      return label;
    }

    public bool IsHiddenFlag()
    {
      bool isHidden = IsHidden;
      return isHidden;
    }

    public string GetDefaultValue()
    {
      string defaultValue = DefaultValue;
      return defaultValue;
    }

    public string GetDescription()
    {
      string description = Description;
      return description;
    }

    public string GetFormat()
    {
      string format = this.Format;
      return format;
    }

    public int GetOrdinal()
    {
      int ordinal = Ordinal;
      return ordinal;
    }

    public ObjectMap GetExtras()
    {
      ObjectMap result = extras;
      return result;
    }

    public void SetExtra(string key, string value)
    {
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

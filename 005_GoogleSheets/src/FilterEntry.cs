/*
 * Carries one column-level condition or value: a key naming the column, a string value, a
 * comparison type, the column's ColumnInfo and an optional table. The query builder fills these
 * when it records WHERE comparisons and INSERT or UPDATE values, and the connection builds EQUAL
 * entries from stored rows when resolving an Id range.
 */
namespace GoogleSheets
{
  internal class FilterEntry
  {
    #region Members

    private EvdeFen.Sql.ColumnInfo columnInfo;
    private string key;
    private string value;
    private string displayName;
    private EvdeFen.Sql.SqlTable table;
    /// <summary>
    /// Entries made with the parameterless constructor keep NONE until SetComparison is called.
    /// </summary>
    private EvdeFen.Sql.ComparisonType comparison = EvdeFen.Sql.ComparisonType.NONE;

    #endregion //Members

    public FilterEntry()
    {
    }

    public FilterEntry(string key, string value, EvdeFen.Sql.ComparisonType comparison, EvdeFen.Sql.ColumnInfo columnInfo)
    {
      this.key = key;
      this.comparison = comparison;
      this.value = value;
      this.columnInfo = columnInfo;
    }

    #region Methods

    public EvdeFen.Sql.ColumnInfo GetColumnInfo()
    {
      return columnInfo;
    }

    public void SetColumnInfo(EvdeFen.Sql.ColumnInfo columnInfo)
    {
      this.columnInfo = columnInfo;
    }

    public string GetKey()
    {
      string result = this.key;
      return result;
    }

    public void SetKey(string key)
    {
      this.key = key;
    }

    public void SetComparison(EvdeFen.Sql.ComparisonType comparison)
    {
      this.comparison = comparison;
    }

    public string GetValue()
    {
      return value;
    }

    /// <summary>
    /// Returns exactly what GetValue returns.
    /// </summary>
    public string q() { return GetValue(); }

    public void SetValue(string value)
    {
      this.value = value;
    }

    public string GetDisplayName()
    {
      return displayName;
    }

    public EvdeFen.Sql.SqlTable GetTable()
    {
      return table;
    }

    public void SetTable(EvdeFen.Sql.SqlTable table)
    {
      this.table = table;
    }
    #endregion //Methods
  }
}

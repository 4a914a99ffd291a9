/*
 * A mutable holder for one column's description: a name, a fetch mode, column details and an
 * optional list of allowed values. Each is a public field and also has a matching get and set
 * method. The defaults are an empty name, EntireResult mode, and null for the details and allowed
 * values.
 */
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  /// <summary>
  /// <para>Holds a column's name, kind, details and allowed values.</para>
  /// </summary>
  class ColumnSchema : ColumnCriteriaBuilder
  {

    public string ColumnName
                          = "";
    public QueryHelper.FetchMode Kind
                          = QueryHelper.FetchMode.EntireResult;
    public ColumnInfo ColumnDetails
                          = null;
    /// <summary>
    /// Null means no list of allowed values was given, so code reading it has to handle null.
    /// </summary>
    public SimpleList<string> AllowedValues
                          = null;

    public string GetColumnName() { return this.ColumnName; }
    public QueryHelper.FetchMode GetKind() { return this.Kind; }
    public ColumnInfo GetColumnDetails() { return this.ColumnDetails; }
    public SimpleList<string> GetAllowedValues() { return this.AllowedValues; }

    public void SetColumnName(string val) { this.ColumnName = val; }
    public void SetKind(QueryHelper.FetchMode val) { this.Kind = val; }
    public void SetColumnDetails(ColumnInfo val) { this.ColumnDetails = val; }
    public void SetAllowedValues(SimpleList<string> val) { this.AllowedValues = val; }

  }
}

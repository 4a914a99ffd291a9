/*
 * Keeps one TypeInferrer per column name, creating it on that column's first value and feeding
 * every later value of the column to the same instance, so the column's type narrows as values
 * arrive. columnOrder records column names in first-seen order alongside the map.
 */
using System;

namespace GoogleSheets {
internal class ColumnTypeRegistry {

  KeyIndexMap<String, TypeInferrer> columns;
  ExpressionList<String> columnOrder;
  String culture = "";

  String[] formats = new String[] { };

  bool detectBoolean = true;
  bool detectCurrency = true;
  bool detectDate = true;
  bool detectDateTime = true;
  bool detectDouble = true;
  bool detectInteger = true;
  bool detectLong = true;
  
  bool allowTrailingPercent = false;
  bool trackLength = false;

  public ColumnTypeRegistry()
    : this(false) {
  }

  public ColumnTypeRegistry(bool trackLength)
    : this(true, true, true, true, true, true, true, trackLength) {
  }

  public ColumnTypeRegistry(bool detectBoolean, bool detectCurrency, bool detectDate, bool detectDateTime, bool detectDouble, bool detectInteger, bool detectLong, bool trackLength) {
    columns = new KeyIndexMap<String, TypeInferrer>();
    columnOrder = new ExpressionList<String>();

    this.detectBoolean = detectBoolean;
    this.detectCurrency = detectCurrency;
    this.detectDate = detectDate;
    this.detectDateTime = detectDateTime;
    this.detectDouble = detectDouble;
    this.detectInteger = detectInteger;
    this.detectLong = detectLong;
    this.trackLength = trackLength;
  }

  /// <summary>
  /// Applies only to inferrers created after the call; a column already registered keeps what it
  /// was built with, and SetCulture behaves the same way.
  /// </summary>
  public void SetAllowTrailing(bool allow) {
    allowTrailingPercent = allow;
}

  public void SetCulture(String cultureName) {
    culture = cultureName;
  }

  public KeyIndexMap<String, TypeInferrer> GetColumns() {
    return columns;
  }

  public ExpressionList<String> GetColumnOrder() {
    return columnOrder;
}

  public String GetTypeName(String column) {
    // A column that has never received a value reports "unknown" here and -1 from GetLength.
    return (columns.ContainsKey(column)) ? columns.m(column).GetTypeName() : "unknown";
  }

  public int GetLength(String column) {
    return (columns.ContainsKey(column)) ? columns.m(column).GetMaxLength() : -1;
}

  public String DetectColumnType(String column, String value) {

    if (columns.ContainsKey(column)) {

      return columns.m(column).InferType(value);

    } else {

      // A new inferrer copies the registry's detection flags and trackLength. It then gets the
      // trailing-percent setting, the culture unless fY holds for it, and the formats when any
      // exist, all before its first InferType call.
      TypeInferrer inferrer = new TypeInferrer(column, detectBoolean, detectCurrency, detectDate, detectDateTime, detectDouble, detectInteger, detectLong, trackLength);

      inferrer.SetAllowTrailing(allowTrailingPercent);

      if (!ErrorContext.fY(culture))
        inferrer.SetCulture(culture);

      if (formats.Length > 0)
        inferrer.SetFormats(formats);

      String type = inferrer.InferType(value);

      columns.R(column, inferrer);
      columnOrder.Add(column);

      return type;
    }
}
}
}

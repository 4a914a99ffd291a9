/*
 * Holds formatting options: a delimiter string, two value types and two cultures, each null until
 * set.
 */
using System;

namespace RssDataProvider{
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class FormatSettings
{
  /// <summary>
  /// The delimiter is stored in the _root_element field.
  /// </summary>
  public string GetDelimiter() {
    return _root_element;
  }
  public void SetDelimiter(string root) {
    _root_element = root;
  }
  /// <summary>
  /// Neither type field has a setter in this class, so both getters return null.
  /// </summary>
  public Type GetValueType() {
    return _dbInOutValueType;
  }

  public Type GetTargetType() {
    return _dbRetValueType;
  }

  /// <summary>
  /// When unset, the user culture falls back to the current culture and the fallback culture falls
  /// back to the invariant culture.
  /// </summary>
  public System.Globalization.CultureInfo GetUserCulture() {
    if (_cultureInfo == null) {
      return System.Globalization.CultureInfo.CurrentCulture;
    }
    return _cultureInfo;
  }
  public void SetUserCulture(System.Globalization.CultureInfo info) {
    _cultureInfo = info;
  }
  public System.Globalization.CultureInfo GetFallbackCulture() {
    if (_cultureInfoNumeric == null) {
      return System.Globalization.CultureInfo.InvariantCulture;
    }
    return _cultureInfoNumeric;
  }

  public void SetFallbackCulture(System.Globalization.CultureInfo info) {
    _cultureInfoNumeric = info;
  }

  private string _root_element = null;
  private Type _dbInOutValueType = null;
  private Type _dbRetValueType = null;
  private System.Globalization.CultureInfo _cultureInfo = null;
  private System.Globalization.CultureInfo _cultureInfoNumeric = null;
}

}

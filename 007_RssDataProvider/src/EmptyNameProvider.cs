namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class EmptyNameProvider : NameProviderBase
{
  /// <summary>
  /// Always an empty array, whatever arguments are given, so no names are ever offered.
  /// </summary>
  public string[] GetNames(string catalog, string schema, string table) {
    return new string[0];
  }
}

}

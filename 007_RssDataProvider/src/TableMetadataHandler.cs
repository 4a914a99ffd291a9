using EvdeFen.Sql;

namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal abstract class TableMetadataHandler
{
  public abstract string[] GetNames(string type);

  public abstract ColumnInfo[] GetColumnInfo(string view);

  /// <summary>
  /// Returns the table unchanged when the name is not one this handler owns.
  /// </summary>
  public abstract SqlTable RewriteTable(SqlTable table);

  /// <summary>
  /// Keys passed to GetNames to choose the kind of names wanted.
  /// </summary>
  public static readonly string TablesKeyword = "TABLES";
  public static readonly string ViewsKeyword = "VIEWS";
}

}

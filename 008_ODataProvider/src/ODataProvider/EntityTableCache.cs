/*
 * Builds schema metadata for the site's REST endpoint. Execute first fills tableCache with table
 * and view descriptions, keyed by each one's "entity" extra info, and then calls PopulateSchema.
 * That order matters: AddColumns only forwards columns for tables whose name or schema name is
 * found in tableCache, so an empty cache yields no columns. The MakeUniqueName and
 * SaveColumnMetadata overrides adjust names and context properties as the base class handles each
 * column.
 */
using System;

namespace ODataProvider {
  internal class EntityTableCache : ODataMetadataBuilder, ConnectionCommandBase {

    /// <summary>
    /// Filled in Execute and read in AddColumns to map an entity name back to the table's own name.
    /// </summary>
    private StringDictionary<string, EvdeFen.Sql.TableInfo> tableCache = new StringDictionary<string, EvdeFen.Sql.TableInfo>();

    public void Execute(CommandArguments args) {
      Initialize(args);
      UseETags = false;
      this.NavigationAsViews = false;
      // ConfigureSsoCookie throws when RequestData has no "url", so a url must already be present
      // before this call; it is replaced just after.
      SsoAuthenticator.ConfigureSsoCookie(Connection, args, RequestData);
      // Plain concatenation, so ServiceUrl needs a trailing slash for "_api" to form its own path
      // segment.
      RequestData.PutValue("url", ServiceUrl + "_api");

      try {
        string tablenameStr = args.GetVariable("tablename");

        // With no "tablename" variable every table and view is cached; otherwise only the single
        // table resolved through ColumnProvider.Y is cached.
        if (StringHelper.IsNullOrEmpty(tablenameStr)) {
          EvdeFen.Sql.TableInfo[] tables = Connection.GetTables(null, null, null);

          foreach (EvdeFen.Sql.TableInfo table in tables) {
            tableCache.O(table.GetExtraInfo("entity"), table);
          }

          EvdeFen.Sql.TableInfo[] views = Connection.GetViews(null, null, null);

          foreach (EvdeFen.Sql.TableInfo view in views) {
            tableCache.O(view.GetExtraInfo("entity"), view);
          }
        } else {
          EvdeFen.Sql.TableInfo table = ColumnProvider.Y(args, tablenameStr, true);
          tableCache.O(table.GetExtraInfo("entity"), table);
        }

      } catch (Exception ex) {
        // An exception we aren't prepared for, wrap it.
        throw new ClientException(ex);
      }

      // Runs after the cache is filled, because the AddColumns override consults tableCache.
      PopulateSchema(args);
    }

    protected internal override string MakeUniqueName(string csStr) {
      // The decoded field name goes through StringHelper.jn with " " and "" before the base class
      // makes it unique.
      csStr = StringHelper.jn(FieldTypeNames.DecodeFieldName(csStr), " ", "");

      string strr = base.MakeUniqueName(csStr);

      return strr;
    }

    protected internal override void SaveColumnMetadata(ColumnMetadata column) {
      // Any non-key column of the Files table, matched in any case, sets other:supportsorderby to
      // false on the context.
      if (StringHelper.EqualsIgnoreCase("Files", column.TableName) && !column.IsKey) {
        Context.SetProperty("other:supportsorderby", "false");
      }
      base.SaveColumnMetadata(column);
    }

    protected internal override void AddColumns(QueryNode node, CommandArguments args, string tableName, TableSchema schema, MetadataCache cache, ColumnInfo3 entity, string prefix) {
      foreach (SortInfo column in schema.Columns) {
        // Columns whose SortKey is "Id" in any case are hidden before the base class adds them.
        if (StringHelper.EqualsIgnoreCase(column.SortKey, "Id")) {
          column.IsHidden = true;
        }
      }

      // Looks up the requested table name first and then the schema name; if neither is cached, no
      // columns are added.
      if (tableCache.ContainsKey(tableName)) {
        base.AddColumns(node, args, tableCache.e(tableName).GetTableName(), schema, cache, entity, prefix);
      } else if (tableCache.ContainsKey(schema.Name)) {
        base.AddColumns(node, args, tableCache.e(schema.Name).GetTableName(), schema, cache, entity, prefix);
      }
    }

    public string GetDefaultValue() {
      return "";
    }
  }
}

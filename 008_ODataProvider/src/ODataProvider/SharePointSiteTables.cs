/*
 * Pushes a fixed set of five site tables: groups, users, roles, files and lists. Each has its own
 * _api path under ServiceUrl and an entity name passed as the last argument.
 */
namespace ODataProvider {
  internal class SharePointSiteTables : NavigationViewLister, ConnectionCommandBase {
    public void Execute(CommandArguments args) {
      Initialize(args);
      // Needs "url" already in RequestData, because ConfigureSsoCookie throws without it.
      SsoAuthenticator.ConfigureSsoCookie(Connection, args, RequestData);
      RequestData.PutValue("url", ServiceUrl + "_api");
      AddTable(args, "Groups", ServiceUrl + "_api/web/SiteGroups", "EntitySet", "Groups1");
      AddTable(args, "Users", ServiceUrl + "_api/web/SiteUsers", "EntitySet", "Users1");
      AddTable(args, "Roles", ServiceUrl + "_api/web/RoleDefinitions", "EntitySet", "RoleDefinitions");
      AddTable(args, "Files", ServiceUrl + "_api/files", "EntitySet", "Files");
      AddTable(args, "Lists", ServiceUrl + "_api/web/Lists", "EntitySet", "Lists");
    }

    /// <summary>
    /// Sets one row's properties on args and pushes them as one result; the entity differs from the
    /// table name for Groups, Users and Roles.
    /// </summary>
    private void AddTable(CommandArguments args, string tableName, string href, string kind, string entity) {
      args.SetProperty("TableName", tableName);
      args.SetProperty("other:TableRealName", tableName);
      args.SetProperty("other:TableHref", href);
      args.SetProperty("other:TableKind", kind);
      args.SetProperty("entity", entity);
      args.PushResult();
    }

    public string Describe() {
      return null;
    }
  }
}

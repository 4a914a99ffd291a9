/*
 * Lists the site's lists as tables. Execute requests the lists feed with this object as the
 * callback, and the RegisterEntity override only collects the returned rows into lists. Once the
 * request call has returned, each collected row becomes one pushed table whose href points at that
 * list's Items.
 */
namespace ODataProvider {
  internal class SharePointListLister : ODataEntityLister, ConnectionCommandBase {
    private ValueList<BuilderState> lists;

    public void Execute(CommandArguments args) {
      Initialize(args);
      UseIdUrl = false;
      SsoAuthenticator.ConfigureSsoCookie(Connection, args, RequestData);
      RequestData.PutValue("url", ServiceUrl + "_api");

      // Must be created before the request, because RegisterEntity adds to it during the call.
      lists = new ValueList<BuilderState>();
      RequestData.PutValue("url", ServiceUrl + "_api/lists");
      RequestData.PutValue("repeatElementXPath", "/feed/entry/");
      Context.CallWithCallback(new HttpRequestExecutor(), RequestData, this);

      using (ColumnEnumerator<BuilderState> enumerator = lists.b()) {
        while (enumerator.MoveNext()) {
          BuilderState list = enumerator.Current;
          string title = list.GetValue("content_properties_title");
          string entity = list.GetValue("content_properties_ListItemEntityTypeFullName");
          // Removes the "SP.Data." prefix so that, for example, "SP.Data.TasksListItem" becomes
          // "TasksListItem".
          if (StringHelper.StartsWith(entity, "SP.Data.", true)) {
            entity = StringHelper.Replace(entity, "SP.Data.", "");
          }
          // The href is the _api URL plus the entry's link href plus "/Items".
          string href = ServiceUrl + "_api/" + list.GetValue("link@href") + "/Items";
          AddListTable(args, title, href, "EntitySet", entity, list.GetValue("content_properties_EntityTypeName"), list.GetValue("content_properties_ItemCount"));
        }
      }
    }

    public override void RegisterEntity(BuilderState row) {
      // Replaces the base behaviour: rows are only stored here and are turned into tables after
      // the request.
      lists.Add(row);
    }

    private void AddListTable(CommandArguments args, string tableName, string href, string kind, string entity, string entityTypeName, string itemCount) {
      args.SetProperty("TableName", tableName);
      args.SetProperty("other:TableRealName", tableName);
      args.SetProperty("other:TableHref", href);
      args.SetProperty("other:TableKind", kind);
      args.SetProperty("entity", entity);
      args.SetProperty("other:entitytypename", entityTypeName);
      args.SetProperty("other:itemcount", itemCount);
      args.SetProperty("other:islist", "true");
      args.PushResult();
    }

    public string Describe() {
      return "";
    }
  }
}

/*
 * Lists OData navigation properties as extra views when the connection enables it. LoadNavigation
 * reads that option, runs a SessionOperation to obtain the service session, and passes the session
 * node to AddNavigationViews. AddNavigationViews pushes one result row per relation of each
 * association set entity. When the option is off, no request is made and nothing is pushed.
 */
namespace ODataProvider {
  internal class NavigationViewLister : ODataRequestBuilder, ConnectionCommandBase {
    protected internal bool useSimpleNames = false;
    protected internal bool navigationDisabled = false;
    protected internal bool navigationAsViews = true;
    internal string pathPrefix = "";

    public void Execute(CommandArguments args) {
      Initialize(args);
      LoadNavigation(args);
    }

    public void LoadNavigation(CommandArguments args) {
      if (StringHelper.IsNullOrEmpty(ServiceUrl)) {
        // Falls back to the url already held in RequestData when no ServiceUrl is set.
        ServiceUrl = RequestData.GetValue("url");
      }

      this.navigationAsViews = Connection.GetBoolProperty("NavigationPropertiesAsViews", this.navigationAsViews);
      if (!this.navigationAsViews) {
        // The alternate spelling of the property is read only when the first spelling is false or
        // missing.
        this.navigationAsViews = Connection.GetBoolProperty("NavigationProperitesAsViews", false);
      }

      SessionOperation session = new SessionOperation();
      if (this.navigationAsViews) {
        useSimpleNames = Connection.GetBoolProperty("UseSimpleNames", false);
        args.CallWithInput(session, RequestData);
      }

      // When navigation views are off, the session was never passed to CallWithInput, and its node
      // is not used.
      QueryNode node = session.GetSession();
      if (this.navigationAsViews) {
        AddNavigationViews(node, args);
      }
    }

    public string Describe() {
      return "";
    }

    private void AddNavigationViews(QueryNode node, CommandArguments args) {
      foreach (MetadataCache cache in node.Items) {
        foreach (ColumnInfo3 entity in cache.AssociationSets) {
          foreach (SortableEntry relation in entity.Parent.Relations) {
            // The view name is the entity name, an underscore, and the relation name; for example,
            // entity Orders with relation Items gives Orders_Items.
            string tableName = entity.Name + "_" + relation.SortName;
            Context.SetProperty("TableName", ODataRequestBuilder.TruncateToMaxLength(useSimpleNames ? StringHelper.bf(tableName) : tableName));
            Context.SetProperty("other:ParentIsSingle", entity.IsHidden.ToString());
            Context.SetProperty("other:TableRealName", tableName);
            Context.SetProperty("other:TableHref", ServiceUrl + entity.Name + "/" + relation.SortName);
            // The relation's IsSelected flag chooses between set and single navigation.
            Context.SetProperty("other:TableKind", relation.IsSelected ? "navigation_set" : "navigation_single");
            Context.SetProperty("other:IsResourceURL", "false");
            Context.PushResult();
          }
        }
      }
    }
  }
}

/*
 * Lists an OData service's entity sets and singletons as tables. ConfigureConnection reads the
 * connection options and prepares RequestData, adding a CSRF token fetch header when tokens are in
 * use and none is stored. It then runs a ClearOperation with this object as the callback, through
 * which RegisterEntity receives rows. RegisterEntity turns qualifying rows into pushed results and
 * then copies service values and session headers back onto the connection.
 */
using System;

namespace ODataProvider {
  internal class ODataEntityLister : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// Base for hrefs built from entity names; it ends in "/" unless the url is empty.
    /// </summary>
    private string entityBaseUrl;

    protected internal ValueList<string> seenNames = new ValueList<string>();
    internal bool useSimpleNames = false;
    internal bool allowResourceUrl = false;
    internal string contentType = "";

    public void Execute(CommandArguments args) {
      Initialize(args);
      ConfigureConnection(args);
    }

    public void ConfigureConnection(CommandArguments args) {
      allowResourceUrl = Connection.GetBoolProperty("AllowResourceUrl", allowResourceUrl);
      RequestData.PutValue("allowresourceurl", allowResourceUrl.ToString());
      useSimpleNames = Connection.GetBoolProperty("UseSimpleNames", false);

      entityBaseUrl = RequestData.GetValue("url");
      // Adds the slash so that appending an encoded entity name forms a path segment; for example,
      // ".../service" becomes ".../service/".
      if (!StringHelper.IsNullOrEmpty(entityBaseUrl) && !entityBaseUrl.EndsWith("/")) {
        entityBaseUrl += "/";
      }

      RequestData.PutValue("addHeadersToOutput", "true");

      // A token is requested only when CSRF tokens are in use and none is cached on the
      // connection.
      if (UseCsrfToken && StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("_sapcsrftoken"))) {
        RequestData.AddValue("header:name", "X-CSRF-Token");
        RequestData.AddValue("header:value", "Fetch");
      }

      args.CallWithCallback(new ClearOperation(), RequestData, this);
    }

    public string Describe() {
      CamlStringBuilder sb = new CamlStringBuilder();
      sb.vQ("<mirorel:info                     desc='Lists the entities in OData.'>");
      sb.vQ("<input name='*'               desc='There may be several inputs.' />");
      sb.vQ("<output name='TableName'     desc='The name of the item.' />");
      sb.vQ("<output name='other:TableHref'     desc='The URL to the item.' />");
      sb.vQ("<output name='other:TableKind'     desc='The kind of item.' />");
      sb.vQ("</mirorel:info>");
      return sb.ToString();
    }

    public virtual void RegisterEntity(BuilderState row) {
      string dataFormat = Connection.GetConnectionProperty("DataFormat");
      // Only the first non-empty content type is kept, and only when DataFormat is unset or AUTO.
      if (StringHelper.IsNullOrEmpty(contentType) && !StringHelper.IsNullOrEmpty(row.GetValue("contenttype")) && (StringHelper.IsNullOrEmpty(dataFormat) || StringHelper.EqualsIgnoreCase(dataFormat, "AUTO"))) {
        contentType = row.GetValue("contenttype");
      }

      string kind = row.GetValue("kind");
      string name = row.GetValue("name");
      string title = row.GetValue("title");
      if (StringHelper.IsNullOrEmpty(title)) {
        // Rows without a title fall back to their name.
        title = name;
      }

      // Only EntitySet and Singleton rows whose title is not yet in seenNames become tables.
      if (!seenNames.Contains(title) && !StringHelper.IsNullOrEmpty(kind) && (kind.Equals("EntitySet") || kind.Equals("Singleton"))) {
        if (useSimpleNames) {
          // TableName is optionally passed through StringHelper.bf and then truncated; the
          // untouched name is kept in other:TableRealName.
          row.PutValue("TableName", ODataRequestBuilder.TruncateToMaxLength(StringHelper.bf(title)));
        } else {
          row.PutValue("TableName", ODataRequestBuilder.TruncateToMaxLength(title));
        }
        Context.SetProperty("other:TableRealName", name);

        string href = row.GetValue("href");
        if (StringHelper.IsNullOrEmpty(href)) {
          // Without an href, the URL is built from the base URL and the URL-encoded entity name.
          href = entityBaseUrl + StringHelper.UrlEncode(name);
        }
        Context.SetProperty("other:TableHref", href);
        Context.SetProperty("other:TableKind", row.GetValue("kind"));
        Context.SetProperty("other:ContentType", contentType);

        // The row is marked as the resource URL table only when that is allowed and the row's href
        // appears inside the connection's Url property.
        if (allowResourceUrl && !StringHelper.IsNullOrEmpty(row.GetValue("href")) && Connection.GetConnectionProperty("Url").Contains(row.GetValue("href"))) {
          Context.SetProperty("other:IsResourceURL", "true");
          Context.SetProperty("Description", "The ResourceUrl table.");
        } else {
          Context.SetProperty("other:IsResourceURL", "false");
        }

        seenNames.Add(name);
        Context.PushResult();
      }

      if (!StringHelper.IsNullOrEmpty(row.GetValue("_odataserviceurl"))) {
        Connection.SetConnectionProperty("_odataserviceurl", row.GetValue("odata:_odataserviceurl"));
      }
      if (!StringHelper.IsNullOrEmpty(row.GetValue("_odatatablefeeddata"))) {
        Connection.SetConnectionProperty("_odatatablefeeddata", row.GetValue("odata:_odatatablefeeddata"));
      }

      // Runs for every row, listed or not, so session headers are read even from rows that were
      // skipped.
      ODataRequestBuilder.ReadSessionHeaders(UseCsrfToken, Connection, row);
    }
  }
}

/*
 * Builds the source entity path for following a navigation property from one entity. It then hands
 * RequestData to EntityLinkOperation with this object as callback, and Finish pushes the result.
 * The source path is the table URL plus the fromid value, formatted as an OData literal of the
 * first key column's internal data type.
 */
using System;

namespace ODataProvider {
internal class EntityNavigationOperation : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
  public void Execute(CommandArguments args) {
    Initialize(args);

    BuildNavigationRequest(args);
  }

  public void BuildNavigationRequest(CommandArguments args) {
    string fromTable = Context.GetVariable("fromtable");
    EvdeFen.Sql.ColumnInfo[] columns = ColumnProvider.O(Connection, fromTable);
    string keyType = "";
    string tableUrl;
    if(StringHelper.IsNullOrEmpty(ServiceUrl)) {
      ServiceUrl = RequestData.GetValue("url");
    }

    tableUrl = BuildTableUrl(ServiceUrl, fromTable, args, IncludeMetadata);
    // Only the first key column's type is used. With no key column, keyType stays empty.
    for(int i = 0; i < columns.Length; i++) {
      if(columns[i].GetIsKey()) {
        keyType = columns[i].GetExtraInfo("other:internaldatatype");
        break;
      }
    }
    // convertdatetimetogmt is used when it is true; otherwise the ConvertToGMT property decides.
    bool convertToGmt = Connection.GetBoolProperty("convertdatetimetogmt", false) ? 
      Connection.GetBoolProperty("convertdatetimetogmt", false) : 
      Connection.GetBoolProperty("ConvertToGMT", false);
    double version = GetODataVersionNumber();
    // The version is always written with a dot, even under a culture that formats decimals with a
    // comma; for example, 4,0 becomes 4.0.
    RequestData.PutValue("odataversion", (version + "").Replace(',', '.'));
    // sourceid has the shape tableUrl(keyLiteral)/ with a trailing slash.
    RequestData.PutValue("sourceid", tableUrl + "(" + ODataFormatter.FormatLiteralOptions(keyType, args.GetVariable("fromid"), version, "", convertToGmt, this.GetDateFormat(), GetDateTimeFormat(), this.GetDateTimeOffsetFormat(), "", true) + ")/");
    RequestData.PutValue("destinationentityset", args.GetVariable("navigationproperty"));
    args.CallWithCallback(new EntityLinkOperation(), RequestData, this);
  }

  public string GetDescription() {
    return "";
  }

  public void Finish(BuilderState state) {
    Context.PushResult();
  }
  protected internal bool IncludeMetadata = false;
}
}

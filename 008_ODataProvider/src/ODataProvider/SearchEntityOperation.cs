/*
 * Dispatches a search by operation name. For odataSearch it calls UrlTypeOperation with
 * RequestData and this object as callback, and Finish pushes the result. When a sourcetable
 * variable is set, its formatted entity id is stored under id first. ConnectionOption is a plain
 * holder for a property's key, collection and navigation flags, name, type, namespace and table.
 */
using System;

namespace ODataProvider {
internal class SearchEntityOperation : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
  public void Execute(CommandArguments args) {
    Initialize(args);

    ExecuteSearch(args);
  }

  public void ExecuteSearch(CommandArguments args) {
    ConnectionCommandBase operation = null;
    operationName = Context.GetVariable("operationname");
    string name = Context.GetVariable("operationname");
    if(name.Equals("odataSearch")) operation = new UrlTypeOperation();
    string sourceTable = Context.GetVariable("sourcetable");
    // The id is computed only when sourcetable is non-empty; otherwise RequestData's id is left as
    // it was.
    if(!StringHelper.IsNullOrEmpty(sourceTable)) {
      RequestData.PutValue("id", FormatEntityId(null, sourceTable, GetODataVersionNumber(), false, RequestData, ""));
    }
    args.CallWithCallback(operation, RequestData, this);
  }

  public string GetDescription() {
    CamlStringBuilder info = new CamlStringBuilder();
    info.vQ("<mirorel:info                     desc='Searches for an entity in QuickBooks given an object type and entity name.'>");
    info.vQ("<input name='operationname'   desc='The name of the operation being executed.' required='true' />");
    info.vQ("<input name='*'               desc='Inputs may vary for various operations.' />");
    info.vQ("<output name='id'             desc='Id of the returned entity.' />");
    info.vQ("<output name='*'              desc='Entities may be returned with many values.' />");
    info.vQ("</mirorel:info>");
    return info.ToString();
  }

  public void Finish(BuilderState state) {
    Context.PushResult();
  }

  private string operationName = "";
}

internal class ConnectionOption {
  public ValueList<string> Scopes = null;
  public bool IsKey = false;
  public bool IsCollection = false;
  public bool IsNavigation = false;
  public string Name = "";
  public string Type = "";
  public string Namespace = "";
  public string TableName = "";

  /// <summary>
  /// isNavigation is the last parameter, not next to the other flags. Scopes is not set here and
  /// stays null.
  /// </summary>
  public ConnectionOption(bool isKey, bool isCollection, string name, string type, string ns, string tableName, bool isNavigation) {
    this.IsKey = isKey;
    Name = name;
    this.IsCollection = isCollection;
    this.Type = type;
    Namespace = ns;
    TableName = tableName;
    IsNavigation = isNavigation;
  }
}
}

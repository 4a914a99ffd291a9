/*
 * Configures the connection, lets AppendRows run a ConnectionIdEvent on the input item, then calls
 * ReleaseConnectionEntries with an empty map; the empty InitializeHandlers override adds no
 * response handlers.
 */
using System.Web;
using EvdeFen;
using EvdeFen.Sql;
using GoogleSheets;

namespace GoogleSheets
{
  internal abstract class SheetsRequestCommand : SheetsConnection, IApiMethod
  {
    public virtual void Execute(IRequestContext context)
    {
      this.Configure(context);
      AppendRows();
      SqlApiHelpers.ReleaseConnectionEntries(context, new KeyIndexMap<string, Item>(), new object(), true);
    }

    public override void InitializeHandlers()
    {
    }

    public virtual void AppendRows()
    {
      this.Context.Run(new ConnectionIdEvent(), InputItem); //GET
    }

    //Serializer layer
    public string GetPageToken()
    {
      string token = "";
      return token;
    }
  }
}

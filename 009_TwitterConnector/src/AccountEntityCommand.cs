/*
 * Queries Twitter Ads entities of the type named by the EntityType input and returns them page by
 * page. Execute stores the context and runs QueryEntities, and any exception is rethrown as an
 * ApiException carrying its message. For the "accounts" type the request goes to the accounts
 * root; any other type is requested under the resolved account id. The response's /json/data array
 * goes to RunPagedQuery with this command as the handler, and SetNextPage adds the account id to
 * each row before advancing.
 */
using System;
using System.Data.SqlTypes;
using System.Security.Cryptography.X509Certificates;
using System.Net.Mail;
using EvdeFen.CLR.ServiceInterface.Entry;
using EvdeFen.CLR.Entry.ServiceBase;
using EvdeFen.CLR.Entry.XMLSource;
using EvdeFen.CLR.XMLSource.XmlClient;
using EvdeFen.CLR.Entry.CBinSource;
using EvdeFen.CLR.Entry.JSONSource;
using EvdeFen.CLR.SplitSource.XmlClient;
using EvdeFen.CLR.TableStructureSource.XmlClient;
using EvdeFen.CLR.TableStructureSource.Entry;
using EvdeFen.CLR.EvdeFenSecurity;
using EvdeFen.CLR.Memory.XmlClient;
using EvdeFen.CLR.Utilities.XmlClient;
using EvdeFen.CLR.Communication.XmlClient;
using EvdeFen.CLR.Dependencies;
using EvdeFen.Twitter.Schema;
namespace Twitter.Connector {
internal class AccountEntityCommand: TwitterConnectorBase, ICommand, IResumable
{
    private string accountId;
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        this.QueryEntities(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    private void QueryEntities(ExecutionContext2 input)
      {
      this.ConfigureAuthentication();
      string url = "https://ads-api.twitter.com/6/accounts/";
      string entityType = Connection.GetInput("EntityType");
      if(!StringHelper.EqualsIgnoreCase(entityType,"accounts"))
        {
        // accountId is assigned only here, so for the "accounts" type it keeps its prior value
        // (null on a fresh instance), and SetNextPage outputs that.
        accountId = GetAccountId(Connection);
        // Example: account id abc and EntityType campaigns give the accounts root followed by
        // abc/campaigns.
        url = url + accountId + "/" + entityType;
        }
      ItemBag parameters = new ItemBag();
      // Lower-cased before sending, so an input of True is sent as with_deleted=true.
      parameters.Add("with_deleted",Connection.GetInput("includedeleted").ToLower());
      // The cursor is added only when a page token is supplied, so a call without one starts at
      // the first page.
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
        {
        parameters.Add("cursor",Connection.GetInput("nextpagetoken"));
        }
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      string response = ExecuteRequest(builder,request,input,"GET",url,parameters,null);
      RunPagedQuery(response,"/json/data",builder.GetUrl(),this);
      }
    public void SetNextPage(IOperationContext context)
      {
      context.SetOutput("accountId",accountId);
      context.Next();
      }

    public void OnResponse(IResultSink<ExecutionContext2> results)
      {
      }
    public string Describe()
      {
      string info = "";
      return info;
      }

    public AccountEntityCommand()
      : base()
      {
      }
    }
}

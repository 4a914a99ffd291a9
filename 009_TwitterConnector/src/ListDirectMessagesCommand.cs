/*
 * Lists direct message events page by page, asking for 50 per request. ListMessages maps the
 * optional inputs onto query parameters: min_id is sent as since_id, and a next page token is sent
 * as cursor in place of max_id. RunPagedQuery reads the /json/events array with this command as
 * the resumable handler. SetNextPage adds no columns of its own and only advances to the next row.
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
internal class ListDirectMessagesCommand: TwitterConnectorBase, ICommand, IResumable
{
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        this.ListMessages(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    private void ListMessages(ExecutionContext2 input)
      {
      this.ConfigureAuthentication();
      string url = "https://api.twitter.com/1.1/direct_messages/events/list.json";
      ItemBag parameters = new ItemBag();
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("min_id")))
        {
        // The min_id input is sent under the API name since_id.
        parameters.Add("since_id",Connection.GetInput("min_id"));
        }
      // A page token takes precedence: when nextpagetoken is set, max_id is not sent even if it
      // was supplied.
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")))
        {
        parameters.Add("cursor",Connection.GetInput("nextpagetoken"));
        }
      else if(!StringHelper.IsNullOrEmpty(Connection.GetInput("max_id")))
        {
        parameters.Add("max_id",Connection.GetInput("max_id"));
        }
      // include_entities and skip_status are forwarded only when supplied, with their values
      // passed through unchanged.
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("include_entities")))
        {
        parameters.Add("include_entities",Connection.GetInput("include_entities"));
        }
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("skip_status")))
        {
        parameters.Add("skip_status",Connection.GetInput("skip_status"));
        }
      // The page size is fixed at 50 and cannot be changed by any input.
      parameters.Add("count","50");
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      string response = ExecuteRequest(builder,request,input,"GET",url,parameters,null);
      // The builder's URL is passed along with the response as the source of the rows.
      RunPagedQuery(response,"/json/events",builder.GetUrl(),this);
      }
    /// <summary>
    /// Builds the metadata XML: the auth and common inputs, the filter and paging inputs, the
    /// message and entities schemas, and the user schema with sender_ and recipient_ prefixes.
    /// </summary>
    public string Describe()
      {
      TextBuilder info = new TextBuilder();
      info.Append("<mirorel:info desc='Retrieves direct messages that have been received by the authenticated author.'>");
      info.Append(AuthInputs);
      info.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more recent than) the specified ID. There are limits to the number of Tweets which can be accessed through the API.' />");
      info.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) or equal to the specified ID.' />");
      info.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use max_id.' />");
      info.Append("<input name='include_entities' desc='Whether or not to include entries.' values='true,false'/>");
      info.Append("<input name='skip_status' desc='When set to either true, t or 1 statuses will not be included in the returned user objects.' />");
      info.Append(CommonInputs);
      info.Append(DirectMessageSchema(""));
      info.Append(UserSchema("sender_"));
      info.Append(UserSchema("recipient_"));
      info.Append(EntitiesSchema(""));
      info.Append("</mirorel:info>");
      string result = info.ToString();
      return result;
      }

    /// <summary>
    /// Each row is emitted as the response produced it, with no columns added.
    /// </summary>
    public void SetNextPage(IOperationContext context)
      {
      context.Next();
      }

    public void OnResponse(IResultSink<ExecutionContext2> results)
      {
      }

    public ListDirectMessagesCommand()
      : base()
      {
      }
    }
}

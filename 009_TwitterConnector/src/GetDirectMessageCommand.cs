/*
 * Fetches a single direct message event by id with a GET to the events show endpoint and maps the
 * /json/event object to output columns through RunJsonQuery. Execute stores the context, runs
 * GetMessage and rethrows any exception as an ApiException with its message. The command handles
 * one result, so it has no paging handler.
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
internal class GetDirectMessageCommand: TwitterConnectorBase, ICommand
{
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        this.GetMessage(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    private void GetMessage(ExecutionContext2 input)
      {
      // The id input is checked before authentication is configured, so a missing id fails before
      // any request is built.
      this.RequireAttribute("id");
      this.ConfigureAuthentication();
      // As in the destroy command, the id is trimmed and then passed through
      // StringHelper.StripBrackets.
      string id = StringHelper.StripBrackets(Connection.GetInput("id").Trim());
      string url = "https://api.twitter.com/1.1/direct_messages/events/show.json";
      ItemBag parameters = new ItemBag();
      parameters.Add("id",id);
      // include_entities is forwarded only when supplied; otherwise the request leaves it out.
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("include_entities")))
        {
        parameters.Add("include_entities",Connection.GetInput("include_entities"));
        }
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      string response = ExecuteRequest(builder,request,input,"GET",url,parameters,null);
      RunJsonQuery(response,"/json/event",builder.GetUrl());
      }
    /// <summary>
    /// Builds the metadata XML from the auth and common inputs, the id and include_entities inputs,
    /// the message and entities schemas, and the user schema twice, with sender_ and recipient_
    /// prefixes.
    /// </summary>
    public string Describe()
      {
      TextBuilder info = new TextBuilder();
      info.Append("<mirorel:info desc='Retrieves direct messages that have been received by the authenticated author.'>");
      info.Append(AuthInputs);
      info.Append("<input name='id' desc='The id of the direct message to get.' required='true' />");
      info.Append("<input name='include_entities' desc='Whether or not to include entries.' values='true,false'/>");
      info.Append(CommonInputs);
      info.Append(DirectMessageSchema(""));
      info.Append(EntitiesSchema(""));
      info.Append(UserSchema("sender_"));
      info.Append(UserSchema("recipient_"));
      info.Append("</mirorel:info>");
      string result = info.ToString();
      return result;
      }

    public GetDirectMessageCommand()
      : base()
      {
      }
    }
}

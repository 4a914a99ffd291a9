/*
 * Deletes one direct message by id with a DELETE to the events destroy endpoint and reports one
 * affected row. Execute stores the context, runs DestroyMessage and rethrows any exception as an
 * ApiException with its message.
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
internal class DestroyDirectMessageCommand: TwitterConnectorBase, ICommand
{
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        this.DestroyMessage(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    private void DestroyMessage(ExecutionContext2 input)
      {
      // The id input is checked before authentication is configured, so a missing id fails before
      // any request is built.
      this.RequireAttribute("id");
      this.ConfigureAuthentication();
      // The id is trimmed before StringHelper.StripBrackets is applied.
      string id = StringHelper.StripBrackets(Connection.GetInput("id").Trim());
      string url = "https://api.twitter.com/1.1/direct_messages/events/destroy.json";
      ItemBag parameters = new ItemBag();
      parameters.Add("id",id);
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      // The response body is not read; if no exception is thrown the deletion counts as done and
      // one affected row is reported.
      ExecuteRequest(builder,request,input,"DELETE",url,parameters,null);
      Connection.SetOutput("@affectedrows","1");
      Connection.Next();
      }
    /// <summary>
    /// Builds the metadata XML: the auth and common inputs, the required id input and the direct
    /// message schema.
    /// </summary>
    public string Describe()
      {
      TextBuilder info = new TextBuilder();
      info.Append("<mirorel:info desc='Destroys the direct message matching the specified id.'>");
      info.Append(AuthInputs);
      info.Append("<input name='id' desc='The id of the direct message to destroy.' required='true' />");
      info.Append(CommonInputs);
      info.Append(DirectMessageSchema(""));
      info.Append("</mirorel:info>");
      string result = info.ToString();
      return result;
      }

    public DestroyDirectMessageCommand()
      : base()
      {
      }
    }
}

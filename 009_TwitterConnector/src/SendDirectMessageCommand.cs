/*
 * Sends a direct message by POSTing a JSON message_create event to the events new endpoint, then
 * maps the returned /json/event object to output columns. SendMessage gathers user_id, text and an
 * optional media_id into one ItemBag. BuildMessageBody turns that bag into the JSON body, using
 * EscapeJson for the text. The same bag and body are then passed to ExecuteRequest.
 */
using System;
using System.Text;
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
internal class SendDirectMessageCommand: TwitterConnectorBase, ICommand
{
    public void Execute(IOperationContext context)
      {
        Connection = context;
      try
        {
        this.SendMessage(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    /// <summary>
    /// Sends a direct message as a message_create event. It needs text and recipient_id (or
    /// recipient_screen_name, whose id users/show gives), and can attach media.
    /// </summary>
    private void SendMessage(ExecutionContext2 input)
      {
      this.RequireAttribute("text");
      this.ConfigureAuthentication();
      string url = "https://api.twitter.com/1.1/direct_messages/events/new.json";
      ItemBag parameters = new ItemBag();
      // With neither recipient input set the call fails; when both are set, recipient_id is used
      // and the screen name is ignored.
      if(StringHelper.IsNullOrEmpty(Connection.GetInput("recipient_id")) && StringHelper.IsNullOrEmpty(Connection.GetInput("recipient_screen_name")))
        {
        throw ErrorMessages.CreateException("Direct Message Send","Either a recipient_id or recipient_screen_name must be specified when sending a direct message.", new object[0]);
        }
      else if(!StringHelper.IsNullOrEmpty(Connection.GetInput("recipient_id")))
        {
        parameters.Add("user_id",Connection.GetInput("recipient_id"));
        }
      else
        {
        // screen_name is set on the shared input context, which is later also given to the
        // RequestInfo for the send request.
        input.SetValue("screen_name",Connection.GetInput("recipient_screen_name"));
        ExecutionContext2[] users = Connection.RunForRows(new UserShow(),input);
        // The first row returned by UserShow supplies the recipient id, so the lookup must return
        // at least one row.
        parameters.Add("user_id",users[0].GetValue("id"));
        }
      parameters.Add("text",Connection.GetInput("text"));
      string mediaId = "";
      if(!StringHelper.IsNullOrEmpty(Connection.GetInput("MediaFilePath")))
        {
        ExecutionContext2[] uploads = Connection.RunForRows(new MediaUploadEndpoint(),Connection.GetExecutionContext(),null);
        // An upload that returns an empty MediaId leaves mediaId empty, and the message is then
        // sent without an attachment.
        if(!StringHelper.IsNullOrEmpty(uploads[0].GetValue("MediaId")))
          {
          mediaId = uploads[0].GetValue("MediaId");
          }
        }
      else if(!StringHelper.IsNullOrEmpty(Connection.GetInput("MediaId")))
        {
        mediaId = Connection.GetInput("MediaId");
        }
      if(!StringHelper.IsNullOrEmpty(mediaId))
        {
        parameters.Add("media_id",mediaId);
        }
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      // The body is built from the same parameters bag that ExecuteRequest receives.
      string body = BuildMessageBody(parameters);
      string response = ExecuteRequest(builder,request,input,"POST",url,parameters,body);
      RunJsonQuery(response,"/json/event",builder.GetUrl());
      }
    private string BuildMessageBody(ItemBag parameters)
      {
      string path = "/json/event";
      JsonBuilder json = new JsonBuilder();
      // Values are passed already wrapped in quotes, so JsonBuilder receives JSON string literals
      // rather than bare text.
      json.Add(path + "/type","\"message_create\"");
      path += "/message_create";
      json.Add(path + "/target/recipient_id","\"" + parameters.Get("user_id") + "\"");
      // Only the text goes through EscapeJson; user_id and media_id are inserted inside quotes
      // unescaped.
      json.Add(path + "/message_data/text","\"" + EscapeJson(parameters.Get("text") as string) + "\"");
      if(!StringHelper.IsNullOrEmpty((string)parameters.Get("media_id")))
        {
        // The path is extended so the attachment's type and media id sit under message_data, next
        // to the text.
        path += "/message_data/attachment";
        json.Add(path + "/type",   "\"media\"");
        json.Add(path + "/media/id","\"" + parameters.Get("media_id") + "\"");
        }
      string body = json.ToString();
      return body;
      }
    private static string EscapeJson(string value)
      {
      if(value == null)
        return "";
      StringBuilder escaped = new StringBuilder();
      foreach(char ch in value)
        {
        if(ch == '"' || ch == '\\')
          escaped.Append('\\').Append(ch);
        else if(ch == '\n')
          escaped.Append("\\n");
        else if(ch == '\r')
          escaped.Append("\\r");
        else if(ch == '\t')
          escaped.Append("\\t");
        else if(ch < ' ')
          escaped.Append("\\u").Append(((int)ch).ToString("x4"));
        else
          escaped.Append(ch);
        }
      return escaped.ToString();
      }
    /// <summary>
    /// Builds the metadata XML: the auth and common inputs, both recipient inputs and the required
    /// text input, the message and entities schemas, and the user schema with sender_ and
    /// recipient_ prefixes.
    /// </summary>
    public string Describe()
      {
      TextBuilder info = new TextBuilder();
      info.Append("<mirorel:info desc='Sends a direct message from the authenticated user.'>");
      info.Append(AuthInputs);
      info.Append("<input name='recipient_screen_name' desc='The Twitter screen name to send the message to.' />");
      info.Append("<input name='recipient_id' desc='The Twitter id to send the message to.' />");
      info.Append("<input name='text' required='true' desc='The text of the message to send.' />");
      info.Append(CommonInputs);
      info.Append(DirectMessageSchema(""));
      info.Append(UserSchema("sender_"));
      info.Append(UserSchema("recipient_"));
      info.Append(EntitiesSchema(""));
      info.Append("</mirorel:info>");
      string result = info.ToString();
      return result;
      }

    public SendDirectMessageCommand()
      : base()
      {
      }
    }
}

/*
 * Requests audience insights for an account from the Twitter Ads API and turns each result
 * category into one output row per entry. QueryInsights always sends audience_type, requires
 * audience_value and interaction_type for ORGANIC, and records each input it sends in queryPairs.
 * The response is read with this command registered on a JsonReader, one row per element under
 * /json/data. SetNextPage then copies that row, clears the output, and emits one row per
 * name/percentage pair, repeating the recorded inputs on each.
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
internal class AudienceInsightsCommand: TwitterConnectorBase, ICommand, IResumable
{
    /// <summary>
    /// Name/value pairs of the request inputs, echoed into every output row; this class only
    /// appends to the list and never removes from it.
    /// </summary>
    internal IResultSink<string[]> queryPairs = new IResultSink<string[]>();
    public void Execute(IOperationContext context)
      {
      Connection = context;
      try
        {
        QueryInsights(Connection.GetExecutionContext());
      } catch(Exception ex) {
      throw new ApiException(StringHelper.GetMessage(ex));}

      }
    private void QueryInsights(ExecutionContext2 input)
      {
      this.ConfigureAuthentication();
      string accountId = GetAccountId(Connection);
      string audienceType = Connection.GetInput("audiencetype");
      string audienceValue = Connection.GetInput("audiencevalue");
      string interactionType = Connection.GetInput("interactiontype");
      string url = "https://ads-api.twitter.com/6/insights/accounts/" + accountId;
      queryPairs.Add(new string[]{"accountid",accountId});
      queryPairs.Add(new string[]{"audiencetype",audienceType});
      ItemBag parameters = new ItemBag();
      parameters.Add("audience_type",audienceType);
      // Other audience types send only audience_type; for ORGANIC both extra inputs are mandatory.
      if(StringHelper.EqualsIgnoreCase(audienceType,"ORGANIC"))
        {
        if(!StringHelper.IsNullOrEmpty(audienceValue) && !StringHelper.IsNullOrEmpty(interactionType))
          {
          parameters.Add("audience_value",audienceValue);
          parameters.Add("interaction_type",interactionType);
          queryPairs.Add(new string[]{"audiencevalue",audienceValue});
          queryPairs.Add(new string[]{"interactiontype",interactionType});
          }
        else
          {
          throw ErrorMessages.CreateException("500","AudienceValue and InteractionType fields are required for audience type of \'ORGANIC\'.", new object[0]);
          }
        }
      RequestInfo request = new RequestInfo(input);
      RequestBuilder builder = new RequestBuilder(request);
      string response = ExecuteRequest(builder,request,input,"GET",url,parameters,null);
      JsonReader reader = new JsonReader(Connection);
      reader.SetSourceUrl(builder.GetUrl());
      reader.Register(this);
      reader.V(true);
      reader.ReadRows(response,null,"/json/data/*",true);
      // When no rows were read, the raw response is passed to VerifyResponse as JSON.
      if(reader.RowCount() == 0)
        {
        VerifyResponse("json",response);
        }
      }
    public void SetNextPage(IOperationContext context)
      {
      // The row is copied before RemoveOutput("*") clears the output, because the loop below reads
      // every value from the copy.
      ExecutionContext2 row = context.NewRecord();
      StringHelper.CopyValues(context.GetOutput(),row,true);
      context.RemoveOutput("*");
      string category = row.GetValue("repeatelementname");
      string typeName = row.GetValue("results_name");
      string percentage = row.GetValue("results_percentage");
      // TypeValue is read only once, from the unsuffixed entry, so every row emitted for this
      // category carries the same value.
      string typeValue = row.GetValue("results_value");
      // The first entry uses the unsuffixed results_ names, then results_1_, results_2_ and so on;
      // the loop stops at the first empty name or percentage. Example: entries for results_ and
      // results_1_ with results_2_name empty emit two rows.
      for(int index = 1; !StringHelper.IsNullOrEmpty(typeName) && !StringHelper.IsNullOrEmpty(percentage); index++)
        {
        // The inputs are set again for each row because Next moves on to a new output row.
        for(int i = 0; i < queryPairs.Count(); i++)
          context.SetOutput(queryPairs.Get(i)[0],queryPairs.Get(i)[1]);
        context.SetOutput("Category",category);
        context.SetOutput("Type",typeName);
        context.SetOutput("Percentage",percentage);
        context.SetOutput("TypeValue",typeValue);
        context.Next();
        typeName = row.GetValue("results_" + index + "_name");
        percentage = row.GetValue("results_" + index + "_percentage");
        }
      }

    public void OnResponse(IResultSink<ExecutionContext2> results)
      {
      }
    /// <summary>
    /// Builds the metadata XML: a description, the shared auth and common inputs, inputs for
    /// user_id, screen_name and include_entities, and the user schema.
    /// </summary>
    public string Describe()
      {
      TextBuilder info = new TextBuilder();
      info.Append("<mirorel:info desc=\'Looks up information on a specified user id or screen name.\'>");
      info.Append(AuthInputs);
      info.Append("<input name=\'user_id\' desc=\'The ID of the user to return results for. Helpful for distinguishing when a valid user ID is also a valid screen name.\' />");
      info.Append("<input name=\'screen_name\' desc=\'The screen name of the user to return results for. Helpful for distinguishing when a valid screen name is also a user ID.\' />");
      info.Append("<input name=\'include_entities\' desc=\'When set to true, each tweet will include a node called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, including: user_mentions, urls, and hashtags.\' values=\'true,false\' default=\'false\' />");
      info.Append(CommonInputs);
      info.Append(UserSchema(""));
      info.Append("</mirorel:info>");
      string result = info.ToString();
      return result;
      }

    public AudienceInsightsCommand()
      : base()
      {
      }
    }
}

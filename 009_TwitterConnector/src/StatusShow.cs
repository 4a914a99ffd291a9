/*
 * Fetches one tweet by id from the Twitter v1.1 statuses/show endpoint and passes the JSON reply
 * to the base class's query runner as output rows. Execute binds the operation context to
 * Connection first, because ShowStatus and the base helpers read their inputs through it.
 * DescribeSchema separately publishes the accepted inputs and the output columns.
 */
using System;

namespace Twitter.Connector {
  #pragma warning disable 109

  internal class StatusShow : TwitterConnectorBase, ICommand {

        public void Execute(IOperationContext axdecoratorDataContext) {
      this.Connection = axdecoratorDataContext;
      try {
        this.ShowStatus(this.Connection.GetExecutionContext());
      }
      catch (Exception ex) {
                // Only the message text of the original exception survives, so callers see an
                // ApiException whatever failed, including a missing id.
                throw new ApiException(StringHelper.GetMessage(ex));
      }
    }

    private void ShowStatus(ExecutionContext2 evdefen) {
                // Checked before authentication is configured, so a missing id fails before any
                // authorization work.
                this.RequireAttribute("id");
                //Get Authorization
                this.ConfigureAuthentication();
        //Get StatusId Value
        String statusId = this.Connection.GetInput("id");

        string url = "https://api.twitter.com/1.1/statuses/show/" + statusId + ".json";

        ItemBag headers = new ItemBag();
        string trimuser = this.Connection.GetInput("trim_user");
        string includeentities = this.Connection.GetInput("include_entities");
        // Sent only for the exact text "true". "false", "True" or an empty input add nothing.
        // Calling Equals here requires GetInput to return non-null.
        if (trimuser.Equals("true")) {
          headers.Add("trim_user", trimuser);
        }
        if (includeentities.Equals("true")) {
          headers.Add("include_entities", includeentities);
        }
        // Always sent, regardless of inputs, so tweets are requested in extended mode.
        headers.Add("tweet_mode", "extended");
        RequestInfo jsonFactory = new RequestInfo(evdefen);
        RequestBuilder currentParser = new RequestBuilder(jsonFactory);
        //Call webClient with our settings for a response
        string response = this.ExecuteRequest(currentParser, jsonFactory, evdefen, "GET", url, headers, null);
                // The base class receives the JSON root "/json" and the final request URL, and
                // turns the reply into output rows.
                this.RunJsonQuery(response, "/json",currentParser.GetUrl());
    }

    #pragma warning disable 108

    public String DescribeSchema() {
      //Create a new TextBuilder to build the metaData
      TextBuilder returnString = new TextBuilder();
      returnString.Append("<mirorel:info desc='Shows a single status message.'>");
      returnString.Append(TwitterConnectorBase.AuthInputs);
      //PARAMETERS FOR show status
      returnString.Append("<input name='id' desc='The id of the status to retrieve.' required='true' />");
      returnString.Append(TwitterConnectorBase.CommonInputs);
      returnString.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID.' values='true,false' default='false' />");
      returnString.Append("<input name='include_entities' desc='When set to true, each tweet will include a node called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, including: user_mentions, urls, and hashtags.' values='true,false' default='false' />");
      returnString.Append(TwitterConnectorBase.StatusSchema( ""));
      returnString.Append(TwitterConnectorBase.EntitiesSchema( ""));
      // User fields are described with a "from_user_" prefix, while status and entity fields have
      // none.
      returnString.Append(TwitterConnectorBase.UserSchema("from_user_"));
      returnString.Append("</mirorel:info>");
      string xmlMetaData = returnString.ToString();
      return xmlMetaData;
    }
  }
}

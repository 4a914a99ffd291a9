/*
 * Reads a user's tweets from the Twitter v1.1 statuses/user_timeline endpoint, up to 200 per
 * request, and supports paging backwards in time. GetTimeline turns the inputs into request
 * parameters and hands the reply to the base paged query runner, with this instance as the
 * callback. SetNextPage then writes a nextpage token on each row, one below that tweet's id. A
 * later call passes the token back as nextpagetoken, and it is sent as max_id.
 */
using System;

namespace Twitter.Connector {
  #pragma warning disable 109

  internal class UserTimeline : TwitterConnectorBase, ICommand, IResumable {

    public void Execute(IOperationContext axdecoratorDataContext) {
      this.Connection = axdecoratorDataContext;
      try {
        this.GetTimeline(this.Connection.GetExecutionContext());
      }
      catch (Exception ex) {
                throw new ApiException(StringHelper.GetMessage(ex));
      }
    }

    private void GetTimeline(ExecutionContext2 evdefen) {
                //Get Authorization
                this.ConfigureAuthentication();
                string url = "https://api.twitter.com/1.1/statuses/user_timeline.json";
                string userid = this.Connection.GetInput("user_id");
                string screenname = this.Connection.GetInput("screen_name");
                ItemBag headers = new ItemBag();

                // At least one identifier is required; when both are given, both are sent.
                if (StringHelper.IsNullOrEmpty(userid) && StringHelper.IsNullOrEmpty(screenname))
                {
                        // Thrown inside the try block in Execute, so it reaches the caller as an
                        // ApiException carrying this message.
                        throw ErrorMessages.CreateException("Status User Timeline", "The user_id or screen_name must be specified.", new object[0]);
                }
                if (!StringHelper.IsNullOrEmpty(userid))
                {
                        headers.Add("user_id", userid);
                }
                if (!StringHelper.IsNullOrEmpty(screenname))
                {
                        headers.Add("screen_name", screenname);
                }
                if (!StringHelper.IsNullOrEmpty(this.Connection.GetInput("min_id")))
                {
                        headers.Add("since_id", this.Connection.GetInput("min_id"));//Not since, but we're using the paging variable that will break if we off by 1
                }
                // nextpagetoken takes priority over an explicit max_id, so a paging call continues
                // from the token even if max_id is also set.
                if (!StringHelper.IsNullOrEmpty(this.Connection.GetInput("nextpagetoken")))
                {
                        headers.Add("max_id", this.Connection.GetInput("nextpagetoken"));
                }
                else if (!StringHelper.IsNullOrEmpty(this.Connection.GetInput("max_id")))
                {
                        headers.Add("max_id", this.Connection.GetInput("max_id"));
                }

                // Requires the exact text "true". Calling Equals here requires GetInput to return
                // non-null.
                if (this.Connection.GetInput("trim_user").Equals("true"))
                {
                        headers.Add("trim_user", this.Connection.GetInput("trim_user"));
                }

                // include_rts is added only when ParseBoolean, given true as its second argument,
                // yields false. The raw input text is what gets sent, for example "false".
                if (!StringHelper.ParseBoolean(this.Connection.GetInput("include_retweets"), true))
                {
                        headers.Add("include_rts", this.Connection.GetInput("include_retweets"));
                }

                // Always requests tweets in extended mode.
                headers.Add("tweet_mode", "extended");

                headers.Add("count", "200");//The list has a max of 200 statuses
                RequestInfo jsonFactory = new RequestInfo(evdefen);
                RequestBuilder currentParser = new RequestBuilder(jsonFactory);
                //Call webClient with our settings for a response
                string response = this.ExecuteRequest(currentParser, jsonFactory, evdefen, "GET", url, headers, null);
                // Passing this lets the runner call SetNextPage for the returned rows.
                this.RunPagedQuery(response, "/json",currentParser.GetUrl(),this);
  }

	   #pragma warning disable 108

    public String DescribeSchema() {
      //Create a new TextBuilder to build the metaData
      TextBuilder returnString = new TextBuilder();
      returnString.Append("<mirorel:info desc='Retrieves a timeline for the authenticated user or id. Only the most recent 3,200 tweets may be returned using this method.'>");
      returnString.Append(TwitterConnectorBase.AuthInputs);
      returnString.Append("<input name='user_id' desc='The ID of the user to return results for. Helpful for distinguishing when a valid user ID is also a valid screen name.' />");
      returnString.Append("<input name='screen_name' desc='The screen name of the user to return results for. Helpful for distinguishing when a valid screen name is also a user ID. ' />");
      returnString.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more recent than) the specified ID. There are limits to the number of Tweets which can be accessed through the API.' />");
      returnString.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) or equal to the specified ID. ' />");
      returnString.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use max_id.' />");
      returnString.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID. Default false.' values='true,false' default='false' />");
      returnString.Append("<input name='include_retweets' desc='When set to true, the timeline will contain native retweets (if they exist) in addition to the standard stream of tweets. The output format of retweeted tweets is identical to the representation you see in home_timeline. Default true.' values='true,false' default='true' />");
      returnString.Append(TwitterConnectorBase.CommonInputs);
      returnString.Append(TwitterConnectorBase.StatusSchema( ""));
      returnString.Append(TwitterConnectorBase.EntitiesSchema( ""));
      returnString.Append(TwitterConnectorBase.UserSchema("from_user_"));
      returnString.Append("</mirorel:info>");
      string xmlMetaData = returnString.ToString();
      return xmlMetaData;
    }

    public void SetNextPage(IOperationContext output) {
                // max_id is inclusive, so the token is the id minus one, which keeps that tweet
                // from repeating on the next page: id "1000" gives nextpage "999". With 0 as the
                // fallback argument to ParseInt64, an id it cannot read gives "-1".
                output.GetOutput().SetValue("nextpage", (StringHelper.ParseInt64(output.GetOutput().GetValue("id"), 0L) - 1L).ToString());
                // Moves on to the next row after the token is written.
                output.Next();
        }
    public void OnResponse(IResultSink<ExecutionContext2> e) {
    } 
  }
}

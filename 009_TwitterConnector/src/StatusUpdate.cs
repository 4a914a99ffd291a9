/*
 * Posts a new tweet to the Twitter v1.1 statuses/update endpoint from the operation's inputs.
 * UpdateStatus checks that text is present and configures authentication. It then adds each
 * optional parameter only when it has a usable value, and joins media ids from either a per-row
 * media upload run or a MediaId item list into one comma-separated value. The POST reply goes to
 * the base class's JSON query runner. Execute turns any failure, including the media-limit error
 * thrown here, into an ApiException carrying only the message.
 */
using System;

namespace Twitter.Connector {
  #pragma warning disable 109

  internal class StatusUpdate : TwitterConnectorBase, ICommand {

    public void Execute(IOperationContext axdecoratorDataContext) {
      this.Connection = axdecoratorDataContext;
      try {
        this.UpdateStatus(this.Connection.GetExecutionContext());
      }
      catch (Exception ex) {
                throw new ApiException(StringHelper.GetMessage(ex));
      }
    }

    private void UpdateStatus(ExecutionContext2 evdefen) {
                // Fails before authentication or any request if text is absent.
                this.RequireAttribute("text");
                string url = "https://api.twitter.com/1.1/statuses/update.json";
                //Get Authorization
                this.ConfigureAuthentication();
                ItemBag headers = new ItemBag();
                // The text input is sent under the parameter name status.
                headers.Add("status", this.Connection.GetInput("text"));
                string trimuser = this.Connection.GetInput("trim_user");
                // Equals is called on the value directly, so this relies on GetInput returning non-null
                // for an unset input.
                if (trimuser.Equals("true"))
                {
                        headers.Add("trim_user", trimuser);
                }

                // Unlike trim_user, these optional values are sent whenever they are non-null and
                // non-empty, whatever their content. lat and long are checked separately, so one
                // can be sent without the other.
                string includeentities = this.Connection.GetInput("in_reply_to_status_id");
                if (!(includeentities == null || includeentities.Equals("")))
                {
                        headers.Add("in_reply_to_status_id", includeentities);
                }

                string latitiude = this.Connection.GetInput("lat");
                if (!(latitiude == null || latitiude.Equals("")))
                {
                        headers.Add("lat", latitiude);
                }

                string longitude = this.Connection.GetInput("long");
                if (!(longitude == null || longitude.Equals("")))
                {
                        headers.Add("long", longitude);
                }

                string placeid = this.Connection.GetInput("place_id");
                if (!(placeid == null || placeid.Equals("")))
                {
                        headers.Add("place_id", placeid);
                }

                string displaycoordinates = this.Connection.GetInput("display_coordinates");
                // Requires the exact text "true", as trim_user does, with the same reliance on
                // GetInput returning non-null.
                if (displaycoordinates.Equals("true"))
                {
                        headers.Add("display_coordinates", displaycoordinates);
                }

                // Media ids come from one of two sources. When any MediaFilePath item exists,
                // every row is run through MediaUploadEndpoint and the ids are read from the first
                // returned context. Otherwise up to four MediaId items are joined. A comma is
                // added only once media_ids is non-empty, so ids "11" and "22" become "11,22" with
                // no leading comma. The four-item check applies only to the MediaId branch.
                string media_ids = "";

                //If there is a "Media" section in a multi-section output page
                if (this.Connection.Count("MediaFilePath") > 0)
                {
                        //proccess all rows for arrays that have the media file paths in them.
                        ExecutionContext2[] dataArray = this.Connection.RunForRows(new MediaUploadEndpoint(), this.Connection.GetExecutionContext(), null);
                        //Merge all results into a single upload
                        for (int i = 1; i <= dataArray[0].CountValues("MediaId"); i++)
                        {
                                //If we are on our second or greater iteration add a comma for the delimiter
                                if (!StringHelper.IsNullOrEmpty(media_ids))
                                {
                                        media_ids += ",";
                                }
                                // Values are read 1-based as MediaId#1 through MediaId#n, from
                                // dataArray[0] alone. The loop runs while i is at most
                                // CountValues, so n values give n ids.
                                media_ids += dataArray[0].GetValue("MediaId#" + i);
                        }
                }
                else //Otherwise media is in CS2 and we use that
                {
                        if (this.Connection.Count("MediaId") > 0)//CS2
                        {
                                // Five or more MediaId items fall to the else branch and throw.
                                // One to four are joined in index order, starting at 0.
                                if (this.Connection.Count("MediaId") <= 4)//CS2
                                {
                                        for (int i = 0; i < this.Connection.Count("MediaId"); i++)
                                        {
                                                string mediaStr = this.Connection.Get("MediaId", i);
                                                //If we are on our second or greater iteration add a comma for the delimiter
                                                if (!StringHelper.IsNullOrEmpty(media_ids))
                                                {
                                                        media_ids += ",";
                                                }
                                                media_ids += mediaStr;
                                        }
                                }
                                else
                                {
                                        // Thrown inside the try block in Execute, so it is caught
                                        // there and rethrown as an ApiException carrying this
                                        // message.
                                        throw ErrorMessages.CreateException("500", "You may include up to 4 photos or 1 animated GIF or 1 video in a Tweet!", new object[0]);
                                }

                        }
                }
                // An empty result means no media, so the parameter is omitted rather than sent
                // empty.
                if (!(media_ids == null || media_ids.Equals("")))
                {
                        headers.Add("media_ids", media_ids);
                }

                RequestInfo jsonFactory = new RequestInfo(evdefen);
                RequestBuilder currentParser = new RequestBuilder(jsonFactory);
                //Call webClient with our settings for a response
                string response = this.ExecuteRequest(currentParser, jsonFactory, evdefen, "POST", url, headers, null);
                this.RunJsonQuery(response, "/json",currentParser.GetUrl());
    }

    public String DescribeSchema() {
      //Create a new TextBuilder to build the metaData
      TextBuilder returnString = new TextBuilder();
      returnString.Append("<mirorel:info desc='Updates an authors status. Authentication required.'>");
      returnString.Append(TwitterConnectorBase.AuthInputs);
      //PARAMETERS FOR update status
      returnString.Append("<input name='text' desc='The text of the new status. (Up to 140 characters.)' required='true'/>");
      returnString.Append("<input name='trim_user' desc='When set to true, each tweet returned in a timeline will include a user object including only the status authors numerical ID.' values='true,false' default='false' />");
      returnString.Append("<input name='in_reply_to_status_id' desc='The ID of an existing status that the update is in reply to. ' />");
      returnString.Append("<input name='lat' desc='The latitude of the location this tweet refers to. This parameter will be ignored unless it is inside the range -90.0 to +90.0 (North is positive) inclusive. It will also be ignored if there is not a corresponding long parameter.' />");
      returnString.Append("<input name='long' desc='The longitude of the location this tweet refers to. The valid ranges for longitude are -180.0 to +180.0 (East is positive) inclusive. This parameter will be ignored if outside that range, if it is not a number, if geo_enabled is disabled, or if there not a corresponding lat parameter.' />");
      returnString.Append("<input name='place_id' desc='A place in the world. These IDs can be retrieved from geo/reverse_geocode. ' />");
      returnString.Append("<input name='display_coordinates' desc='Whether or not to put a pin on the exact coordinates a tweet has been sent from. ' values='true,false' default='false' />");

      // CommonInputs follows this operation's own inputs and comes before the output schema.
      returnString.Append(TwitterConnectorBase.CommonInputs);
      // Only the status fields are described; no entity or user sections are appended, unlike
      // StatusShow.
      returnString.Append(TwitterConnectorBase.StatusSchema( ""));
      returnString.Append("</mirorel:info>");
      string xmlMetaData = returnString.ToString();
      return xmlMetaData;
    }
  }
}

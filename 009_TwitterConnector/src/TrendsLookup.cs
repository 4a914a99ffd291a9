/*
 * Returns trending topics for a place, first resolving the place to a WOEID unless one is given.
 * GetTrends makes up to two GET calls: trends/closest turns latitude and longitude into a WOEID,
 * and trends/place then fetches the trends for it. Both result sets come back through SetNextPage,
 * and the which field tells it whether the current rows are the closest-place reply or trend rows.
 * Location values captured in the first stage are copied onto every trend row in the second.
 */
using System;

namespace Twitter.Connector {
  #pragma warning disable 109

  internal class TrendsLookup : TwitterConnectorBase, ICommand, IResumable {
    /// <summary>
    /// Filled only by the closest-place stage. When a woeid input is supplied, country and
    /// countryCode stay empty, as do latitude and longitude, so those outputs come back blank.
    /// </summary>
    private string country = "";
    private string countryCode = "";
    private string latitude = "";
    private string longitude = "";
    private string woeid = "";
    /// <summary>
    /// Stage selector read by SetNextPage. Its default of 0 equals WHICH_WOEID until GetTrends sets
    /// it.
    /// </summary>
    private int which;
    /// <summary>
    /// Counts trend rows for the generated id. It starts at 0 for a new instance and only grows, so
    /// numbering begins at 1.
    /// </summary>
    private int totalNumber = 0;

    private static int WHICH_WOEID = 0;
    private static int WHICH_TREND = 1;

    public void Execute(IOperationContext axdecoratorDataContext) {
      this.Connection = axdecoratorDataContext;
      try {
        this.GetTrends(this.Connection.GetExecutionContext());
      }
      catch (Exception ex) {
                throw new ApiException(StringHelper.GetMessage(ex));
      }
    }

    private void GetTrends(ExecutionContext2 evdefen) {
                //Get Authorization
                this.ConfigureAuthentication();
                string url = "https://api.twitter.com/1.1/trends/closest.json";
                ItemBag headers = new ItemBag();

                RequestInfo jsonFactory = new RequestInfo(evdefen);
                RequestBuilder currentParser = new RequestBuilder(jsonFactory);

                if (StringHelper.IsNullOrEmpty(this.Connection.GetInput("woeid"))) {//short circut if woeid exists
                  // Each coordinate is sent and remembered only if given. With neither, the
                  // closest call goes out with no lat or long.
                  if (!StringHelper.IsNullOrEmpty(this.Connection.GetInput("latitude"))) {
                    headers.Add("lat", this.Connection.GetInput("latitude"));
                      this.latitude = this.Connection.GetInput("latitude");
                  }
                  if (!StringHelper.IsNullOrEmpty(this.Connection.GetInput("longitude"))) {
                    headers.Add("long", this.Connection.GetInput("longitude"));
                      this.longitude = this.Connection.GetInput("longitude");
                  }
                  // Set before the call because RunPagedQuery calls SetNextPage on this instance
                  // while it processes the reply.
                  this.which = WHICH_WOEID;
                  //Call webClient asking for closest woeid
                  string response = this.ExecuteRequest(currentParser, jsonFactory, evdefen, "GET", url, headers, null);
                  //Get the closest woeid: do not run interval stuff.
                  RunPagedQuery(response, "/json", currentParser.GetUrl(),this);
                }else
                {
                    // A supplied woeid skips the first request entirely.
                    this.woeid = this.Connection.GetInput("woeid");
                }
                //else use woeid as provided:Twitter will return an error if
                //there is no 'Where On Earth' woeid anyway: Thus no Error catching
                //here: Let WC take care of it.
                url = "https://api.twitter.com/1.1/trends/place.json";
                headers = new ItemBag();
                // If the closest lookup produced no row, this.woeid is still empty here and the
                // place request is sent with an empty id.
                headers.Add("id", this.woeid);
                // Switched before the second query so that SetNextPage treats the coming rows as
                // trends.
                which = WHICH_TREND; //Swap to returning trend values
                ItemBag namespaces = new ItemBag();
                // Maps the reply's as_of value to the date column, which SetNextPage reads to
                // build each id.
                namespaces.Add("/json/as_of", "date");
                //Call webClient asking for trend values with the woeid
                string trendsResponse = this.ExecuteRequest(currentParser, jsonFactory, evdefen, "GET", url, headers, null);
                //Get the trend data: run intervaul stuff.
                RunQuery(trendsResponse, "/json/trends", currentParser.GetUrl(),this,namespaces);
              }

    public String DescribeSchema() {
      //Create a new TextBuilder to build the metaData
      TextBuilder returnString = new TextBuilder();
      returnString.Append("<mirorel:info desc='Shows the trending topics.'>");
      returnString.Append(TwitterConnectorBase.AuthInputs);
      //PARAMETERS FOR trends
      returnString.Append("<input name='latitude' desc='The latitude to look for trends in.' default='40.7142' />");
      returnString.Append("<input name='longitude' desc='The longitude to look for trends in.' default='-74.0064' />");
      returnString.Append("<input name='woeid' desc='A Where On Earth id for the location. Input this to keep from making an extra request to get the woeid from Twitter each time.' />");
      returnString.Append(TwitterConnectorBase.CommonInputs);
      // These outputs are written out here, not taken from the StatusSchema helpers that the
      // status operations use.
      returnString.Append("<output name=id              desc='A unique id of the topic in the format Date | #.'/>");
      returnString.Append("<output name=woeid           desc='A Where On Earth id for the location. Input this to keep from making an extra request to get the woeid from Twitter each time.'/>");
      returnString.Append("<output name=date            desc='Date the topic is trending.'/>");
      returnString.Append("<output name=country         desc='The country the topic is trending in.'/>");
      returnString.Append("<output name=countryCode     desc='The contry code the topic is trending in.'/>");
      returnString.Append("<output name=topic           desc='The trending topic.'/>");
      returnString.Append("<output name=search_terms    desc='The search terms you would need to search for this trending topic.'/>");
      returnString.Append("<output name=events          desc='Any events associated with the topic.'/>");
      returnString.Append("<output name=url             desc='A url to the Twitter seach for this topic.'/>");
      returnString.Append("<output name=latitude        desc='The latitude where trends are being searched for.'/>");
      returnString.Append("<output name=longitude       desc='The longitude where trends are being searched for.'/>");
      returnString.Append("<output name=promoted_content  desc='Any promoted content that is associated with the topic.'/>");

      returnString.Append("</mirorel:info>");
      string xmlMetaData = returnString.ToString();
      return xmlMetaData;
    }

    public void SetNextPage(IOperationContext output)
        {
        if (which == WHICH_WOEID)
        {
          // Only the first closest-place row is taken; once woeid is set, later rows are ignored.
          if (StringHelper.IsNullOrEmpty(this.woeid)) {//If we have no woeid go close the closest column and get it from the closest table
            this.country = output.GetOutput().GetValue("country");
            // The value is read under "countrycode" in lower case and later written out as
            // "countryCode".
            this.countryCode = output.GetOutput().GetValue("countrycode");
            this.woeid = output.GetOutput().GetValue("woeid");
             }
        }else if (which == WHICH_TREND)
        {
                    totalNumber++;
                    // The id joins the row's date with the running count, so date D and the third
                    // trend give "D | 3". The id is set on the row context passed in, while the
                    // remaining values go through Connection.
                    output.SetOutput("id", output.GetOutput().GetValue("date") + " | " + totalNumber);
                    // The trend row's query and name values are renamed to search_terms and topic.
                    Connection.SetOutput("search_terms", output.GetOutput().GetValue("query"));
                    Connection.SetOutput("topic", output.GetOutput().GetValue("name"));
                    Connection.SetOutput("country", this.country);
                    Connection.SetOutput("countryCode", this.countryCode);
                    Connection.SetOutput("latitude", this.latitude);
                    Connection.SetOutput("longitude", this.longitude);
                    Connection.SetOutput("woeid", this.woeid);
                    // Advances after every trend row. No Next call is made in the closest-place
                    // stage.
                    output.Next();
        }
    }

    public void OnResponse(IResultSink<ExecutionContext2> response) {
    } 

  }
}

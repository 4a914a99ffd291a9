/*
 * Operations for Twitter 1.1 endpoints: a status stream, favorites, geo lookup, lists and the
 * OAuth authorization URL. Each REST operation has the same shape. Execute stores the context in
 * Connection and calls NonStreamResult inside a catch that rewraps any failure as ApiException.
 * NonStreamResult configures authentication, copies the non-empty inputs into an ItemBag under the
 * endpoint's parameter names, runs ExecuteRequest, and feeds the JSON to RunJsonQuery or
 * RunPagedQuery at a fixed path. The stream operation registers itself as the request's listener
 * and turns raw chunks into comma-terminated JSON records for its reader, routing control messages
 * to a separate log path. GetDescription returns the mirorel:info XML that lists each operation's
 * inputs and output schema.
 */
using System;
using System.IO;

namespace Twitter.Connector
{
#line 1 "StreamInput.10"
/// <summary>
/// Streams statuses through listener callbacks rather than a single response. Execute configures
/// the reader and request, StreamResults starts the request, and OnDataReceived reassembles each
/// record from chunks until the request ends or is interrupted.
/// </summary>
class FilterStreamOperation: TwitterConnectorBase, ICommand, IStreamListener, IStreamEvents, IResumable
{
    /// <summary>
    /// Errors raised inside callbacks are kept here and not thrown, because the callbacks run
    /// inside the request. Execute rethrows the error after StreamResults returns, and once it is
    /// set OnDataReceived ignores further data and OnCloseRequested skips its close.
    /// </summary>
    private ConnectorException savedException;
    private JsonReader gJsonReader;
    private string logFile;
    private string connectionId;
    private RequestBuilder gDataRequest;
    private RequestInfo gHttpHeaders;
    private ExecutionContext2 gMetadata;

#line 47 "StreamInput.10"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
    int i;

#line 56 "StreamInput.10"
    // A limit that does not parse gives 0, and 0 means no record limit.
    if (!StringHelper.IsNullOrEmpty(ainput.Get("limit")))
      gCount = StringHelper.ToInt(ainput.Get("limit"), 0);

#line 58 "StreamInput.10"
    // The timeout input is in seconds and is stored in milliseconds, so 30 becomes 30000. A value
    // that does not parse keeps the current nTimeout, whose default of 0 turns the idle check off.
    if (!StringHelper.IsNullOrEmpty(ainput.Get("streamtimeout")))
      nTimeout = 1000 * StringHelper.ToInt(ainput.Get("streamtimeout"), nTimeout);	

#line 60 "StreamInput.10"
    verbosity = StringHelper.ToInt(Connection.Get("verbosity"));
    logFile = Connection.Get("logfile");
    connectionId = getConnectionId( ainput );
  
#line 67 "StreamInput.10"
    ItemBag sendAggregation = new ItemBag();
    ItemBag sendMapInfo = new ItemBag();
    // Each aggregate or map xpath is prefixed with the repeating element, so "/user/name" becomes
    // "/json/user/name" when no repeatelementpath is given. The names are paired with the xpaths
    // by index i.
    string repeatingElement = Connection.Get("repeatelementpath");
    if (StringHelper.IsNullOrEmpty(repeatingElement))
      repeatingElement = "/json";

#line 69 "StreamInput.10"
    for (i=0; i < Connection.Count("aggregatexpaths"); i++)
      sendAggregation.Add(repeatingElement + Connection.Get("aggregatexpaths",i), 
        Connection.Get("aggregatenames",i));
  
#line 71 "StreamInput.10"
    for (i=0; i < Connection.Count("elementmapxpaths"); i++)
      sendMapInfo.Add(repeatingElement + Connection.Get("elementmapxpaths",i),
        Connection.Get("elementmapnames",i));

#line 74 "StreamInput.10"
    // These become request parameters, and StreamResults checks them for follow, track or
    // locations to choose the endpoint.
    for (i=0; i < Connection.Count("parameter:name"); i++)
      gParameterBag.Add(Connection.Get("parameter:name",i), 
        Connection.Get("parameter:value",i));
  
#line 77 "StreamInput.10"
    if (!StringHelper.IsNullOrEmpty(ainput.Get("streamingfilterlevel")))
      gParameterBag.Add("filter_level", ainput.Get("streamingfilterlevel"));
  
#line 80 "StreamInput.10"
    // The headers and the builder share the context's attributes. Registering this object as
    // listener is what routes the stream's data and close events to the callbacks below.
    gMetadata = Connection.Attributes();
    gHttpHeaders = new RequestInfo(gMetadata);
    gDataRequest = new RequestBuilder(gHttpHeaders);
    gDataRequest.AddListener(this);
  
#line 82 "StreamInput.10"
    // The reader is not flushed per record, runs outside streaming mode and pages 50 records
    // unless streampagesize says otherwise. It receives each complete record from OnDataReceived
    // through SendResult.
    gJsonReader = new JsonReader(ainput);
    gJsonReader.SetNeedFlush(false);
    gJsonReader.SetStreamingMode(false);
    gJsonReader.SetStreamPageSize(StringHelper.ToInt(ainput.Get("streampagesize"), 50));
    gJsonReader.SetSource(JsonReader.XML);
    gJsonReader.SetAggregationList(sendAggregation);
    gJsonReader.SetElementMap(sendMapInfo, repeatingElement, true);
  
#line 93 "StreamInput.10"
    // StreamResults blocks until the request ends. The request only runs once EstablishConnection
    // has stamped the start time, because CheckConnection measures idle time from that stamp.
    try 
    { 
      EstablishConnection();
      
#line 97 "StreamInput.10"
      StreamResults();
      if (savedException != null)
        throw savedException;
    }
    catch(Exception e) 
    { 
      // An "Interrupted." message is how a stop through Interrupt (limit or timeout) surfaces, so
      // it ends the operation quietly. Any other failure, including a rethrown savedException, is
      // wrapped as ApiException.
      if (!StringHelper.GetMessage(e).Equals("Interrupted."))
        throw new ApiException(StringHelper.GetMessage(e)); 
    }
    finally 
    { 
      
#line 102 "StreamInput.10"
      // The reader is closed on every exit path, including after an interrupt.
      gJsonReader.CloseConnection(); 
    }
  }

#line 106 "StreamInput.10"
  private void EstablishConnection()
  {
    // Records the current time in milliseconds since midnight as the start of the idle period.
    // When no timeout is set it stores 0, which CheckConnection treats as disabled.
    nSignalTime = (nTimeout > 0) ? ArrayUtil.MillisecondsSinceMidnight(): 0;
  }

#line 109 "StreamInput.10"
  /// <summary>
  /// Interrupts the request when more than nTimeout milliseconds have passed since the last stamp.
  /// For example, with nTimeout 30000, a stamp at 1,000,000 and a current time of 1,031,000, the
  /// gap of 31000 exceeds the timeout and the request is interrupted. It runs from OnDataReceived,
  /// so it is only checked when data arrives.
  /// </summary>
  private void CheckConnection()
  {
    if (nSignalTime > 0 && nTimeout > 0 && 
      ArrayUtil.MillisecondsSinceMidnight() - nSignalTime > nTimeout)
      gDataRequest.Interrupt();
  }
  
#line 114 "StreamInput.10"
  private static string getConnectionId( IOperationContext ainput )
  {
    // Stays null unless the flag input parses as true (false by default). A null id prints as
    // nothing in log lines.
    string connectionId = null;
  
#line 119 "StreamInput.10"
    if (StringHelper.ToBool(ainput.Get(""), false))
      connectionId = ainput.Get("connectionid");
    
    return connectionId;
  }


#line 124 "StreamInput.10"
  private void StreamResults()
  {
    ConfigureAuthentication();
    
#line 126 "StreamInput.10"
    String baseUrl = "";
    string httpMethod = "GET";
  
    // A public stream with follow, track or locations set is a POST to the filter endpoint. Any
    // other public stream uses the sample endpoint and clears every parameter, including
    // filter_level and the parameter:name pairs. User and site streams keep their parameters, and
    // any other type fails with code 500.
    string streamType = Connection.Get("streamtype").ToLower();
    if (streamType.Equals("public"))
    {
      if (gParameterBag.ContainsKey("follow") ||
          gParameterBag.ContainsKey("track") ||
          gParameterBag.ContainsKey("locations"))
      {
        baseUrl = "https://stream.twitter.com/1.1/statuses/filter.json";
        httpMethod = "POST";
      }
      else
      {
        baseUrl = "https://stream.twitter.com/1.1/statuses/sample.json";
        gParameterBag.Clear();
      }
    }
    else if (streamType.Equals("user"))
      baseUrl = "https://userstream.twitter.com/1.1/user.json";
    else if (streamType.Equals("site"))
      baseUrl = "https://sitestream.twitter.com/1.1/site.json";
    else
      throw new ConnectorException("500", 
        "Invalid stream type.");

#line 133 "StreamInput.10"
    // The response is delivered through the listener callbacks, not returned.
    // CheckDisconnectMessage calls this method again to reconnect, which starts a new request from
    // inside the current callback.
    Requester.ExecuteRequest(gDataRequest, gHttpHeaders, gMetadata, 
      httpMethod, baseUrl, gParameterBag, Connection, false, null, false);
  }

#line 139 "StreamInput.10"
  /// <summary>
  /// Logs a control message after ExtractSpecialMessage has set acceptResponse and parsed the
  /// message. The fields are read from Connection's current item, not from the argument. The
  /// initial value 1 matches no branch, so nothing is logged.
  /// </summary>
  public void SetNextPage(IOperationContext aoutput )
  {
    ExecutionContext2 output = Connection.CurrentItem();
    
#line 141 "StreamInput.10"
    TextBuilder sb = new TextBuilder();
    if (acceptResponse == 2)
      sb.Append("Response: LIMIT, Track =  ").Append(output.Get("track"));
    else if (acceptResponse == 3)
    {
      sb.Append("Response: DISCONNECT, ");
      sb.Append(" Code="). Append(output.Get("code"));
      sb.Append(" Stream Name="). Append(output.Get("stream_name"));
      sb.Append(" Reason="). Append(output.Get("reason"));
      // A disconnect also decides whether to reconnect, and that can restart streaming before this
      // log line is written.
      CheckDisconnectMessage(StringHelper.ToInt(output.Get("code")));
    }
    else if (acceptResponse == 4)
    {
      sb.Append("Response: SCRUB GEO, " );
      sb.Append("User Id="). Append(output.Get("user_id"));
      sb.Append("User Id Str="). Append(output.Get("user_id_str"));
      sb.Append("Up To Status Id="). Append(output.Get("up_to_status_id"));
      sb.Append("Up To Status Id Str="). Append(output.Get("up_to_status_id_str"));
    }
    else if (acceptResponse == 5)
    {
      sb.Append("Response: DELETE, ");
      sb.Append("Id="). Append(output.Get("id"));
      sb.Append(""). Append(output.Get(""));
      sb.Append("User Id="). Append(output.Get("user_id"));
      sb.Append("User Id Str="). Append(output.Get("user_id_str"));
    }
    else
      return;
  
#line 151 "StreamInput.10"
    // Control messages are logged only at verbosity 2 or higher. The value comes from the
    // verbosity input and is 1 before Execute sets it.
    if (verbosity >= 2)
      Logger.Get(logFile).Log(verbosity, 
        "[Connection: " + connectionId + "] " + sb.ToString());
  }
  
#line 155 "StreamInput.10"
  /// <summary>
  /// This and the other empty handlers below complete the listener interfaces; the stream has no
  /// work for these events.
  /// </summary>
  public void OnResponse(IResultSink<ExecutionContext2> aitems )
  {
  }

#line 158 "StreamInput.10"
  public void OnHttpError( int aresponseCode, string amessage )
  {
  }
  
#line 166 "StreamInput.10"
  public void OnWarning(string aheader, int aresponseCode, 
    string amessage)
  {
  }
  
#line 168 "StreamInput.10"
  public void OnRedirect( int aresponseCode, string amessage )
  {
  }

#line 171 "StreamInput.10"
  /// <summary>
  /// Error number 1 closes the reader. A failure to close is kept as savedException, and only when
  /// no earlier error is already kept.
  /// </summary>
  public void OnCloseRequested( int aerrno )
  {
#line 178 "StreamInput.10"
    if (savedException == null && aerrno == 1)
      try { this.gJsonReader.CloseConnection(); }
      catch (ConnectorException e) { savedException = e; }

#line 183 "StreamInput.10"
    return;
  }

#line 184 "StreamInput.10"
  public void OnNotice( int aresponseCode, string amessage )
  {
  }

#line 185 "StreamInput.10"
  public void OnHeader(String aheader, String avalue)
  {
    // Passes the response's content type to the reader so it can parse the body to match.
    if (StringHelper.SameText(aheader, "Content-type"))
       gJsonReader.SetContentType(avalue);
  }

#line 188 "StreamInput.10"
  public void OnCloseRequested( int aerrno, String amessage, 
    String aerrorStream )
  {
#line 193 "StreamInput.10"
    return;
  }

#line 195 "StreamInput.10"
  public void OnFlags( string auri, bool[] aflags )
  {
#line 197 "StreamInput.10"
    return;
  }

#line 207 "StreamInput.10"
  public void OnMetadata( string ameta, string acontentType,
    string awcontentType,  string acontentDisposition, string acontentId,
    bool aisFile)
  {
#line 212 "StreamInput.10"
  }

#line 214 "StreamInput.10"
  public void OnBinaryReceived( byte[] ameta, string acontentType,
    string acontentDisposition, string acontentId,
    bool[] aisFile)
  {
#line 219 "StreamInput.10"
  }

#line 221 "StreamInput.10"
  public void OnMessage( string aboundary )
  {
#line 223 "StreamInput.10"
  }

#line 225 "StreamInput.10"
  public void OnHttpStatus( int responseCode )
  {
#line 227 "StreamInput.10"
  }

#line 230 "StreamInput.10"
  public void OnWarningDetails(string auri, int aerrno, 
    string amessage)
  {
#line 235 "StreamInput.10"
  }
  
    /// <summary>
    /// Kind of the last control message: 1 none, 2 limit, 3 disconnect, 4 scrub_geo, 5 delete.
    /// ExtractSpecialMessage sets it and SetNextPage reads it.
    /// </summary>
    private int acceptResponse = 1;
    private int verbosity = 1;
    /// <summary>
    /// Stop after this many records when above 0. recordCount counts the records sent to the
    /// reader.
    /// </summary>
    private int gCount = 0;
    private int recordCount = 0;
    private int nTimeout = 0;
    private long nSignalTime = 0;
    
    /// <summary>
    /// The first chunk gets "[" in front so that the comma-terminated records sent afterwards form
    /// the body of a JSON array.
    /// </summary>
    private bool firstBracket = true;
    /// <summary>
    /// Set after a control message so the rest of that message's line is skipped, up to a chunk
    /// that ends in a line break.
    /// </summary>
    private bool flushInput = false;
    /// <summary>
    /// Holds a record's earlier chunks until a chunk ending in a line break completes it.
    /// </summary>
    private TextBuilder concat = new TextBuilder();
    private ItemBag gParameterBag = new ItemBag();
    private ChunkParser sBuffer = new ChunkParser();
    
#line 236 "StreamInput.10"
  /// <summary>
  /// Reassembles records from raw chunks. Only calls with byte_count 1 are processed, and nothing
  /// is processed once an error is kept.
  /// </summary>
  public void OnDataReceived(int byte_count, long position, int buffer_size, 
    byte[] buffer)
  {
#line 238 "StreamInput.10"
    if (savedException != null || byte_count != 1)
      return;
      
    try
    {
#line 242 "StreamInput.10"
      // The idle check runs before any filtering, so even empty or keep-alive chunks can trigger
      // the timeout interrupt.
      this.CheckConnection();

#line 246 "StreamInput.10"
      if (buffer.Length == 0)
        return;
        
#line 248 "StreamInput.10"
      // A chunk holding only CR LF is a blank keep-alive line and carries no data.
      if (buffer.Length == 2 && buffer[0] == 13 && buffer[1] == 10)
        return;
  
#line 251 "StreamInput.10"
      string content = "";
      sBuffer.InitBuffer(buffer);
      if (firstBracket)
      {
        firstBracket = false;
        content = "[" + sBuffer.Content();
      }
      else
        content = sBuffer.Content();
  
#line 261 "StreamInput.10"
      int status = gDataRequest.Status();
      // A 416 or 406 status becomes an error. The catch below keeps it, and Execute rethrows it.
      if (status == 416 || status == 406)
        throw ErrorMessages.CreateException("" + status, content, new object[] { "" });
  
#line 264 "StreamInput.10"
      if (flushInput)
      {
        if ((content.EndsWith("\r\n")) || (content.EndsWith("\r")) || 
          (content.EndsWith("\n")))
          flushInput = false;
        return;
      }
  
#line 272 "StreamInput.10"
      // A control message is parsed and logged on its own and is never added to the record stream.
      if (ExtractSpecialMessage( content ))
      {
        flushInput = true;
        return;
      }

#line 278 "StreamInput.10"
      // A line break marks the end of a record. For example, chunks "{"id":1" and "}\r\n" arrive,
      // the first gaining a leading "[". concat becomes "[{"id":1}" and the reader receives
      // "[{"id":1},". Replacing "}{" with "},{" splits records that arrived back to back into
      // array elements.
      if ((content.EndsWith("\r\n")) || (content.EndsWith("\r")) || 
        (content.EndsWith("\n")))
      {
        content = content.Replace("\r\n", "");

#line 283 "StreamInput.10"
        // Only CR LF pairs are removed, so a line of bare whitespace is caught here and dropped.
        if (content.Trim().Length == 0)
          return;
    
#line 285 "StreamInput.10"
        if (content.Trim().Length == 1) content = content.Trim();
    
#line 287 "StreamInput.10"
        concat.Append(content);
        content = StringHelper.Clean( concat.ToString().Replace("}{", "},{"))
              + ",";
    
#line 290 "StreamInput.10"
        concat.SetLength(0);
        gJsonReader.SendResult(content);
        recordCount++;
  
#line 293 "StreamInput.10"
        // With a limit of 10, the 10th record interrupts the request, and Execute then ends
        // without an error.
        if (gCount > 0 && recordCount >= gCount)
          gDataRequest.Interrupt();

#line 297 "StreamInput.10"
        // Restarting the timer after each complete record makes the timeout measure the idle time
        // between records, not the total run time.
        EstablishConnection();
      }
      else
      {
        // A partial chunk is stored with back-to-back records already split, and sent later once
        // the line ends.
        content = content.Replace( "}{", "},{");
        concat.Append(content);
      }
    }
    catch (ConnectorException e)
    {
      // Kept and not thrown, since the error would otherwise escape into the request's callback
      // loop.
      savedException = e;
    }
  }
  
#line 302 "StreamInput.10"
  /// <summary>
  /// Recognises a control message by its leading JSON key and parses it at the matching path with
  /// this operation registered on a fresh reader. The chosen acceptResponse then drives the log
  /// text in SetNextPage. It returns false for ordinary records.
  /// </summary>
  private bool ExtractSpecialMessage( string content )
  {
#line 304 "StreamInput.10"
    string filterPath = "";

#line 306 "StreamInput.10"
    JsonReader oa = new JsonReader(Connection);
#line 306 "StreamInput.10"
    oa.Register(this);
    bool recX = false;

#line 308 "StreamInput.10"
    if (content.StartsWith("{\"disconnect\":{"))
    {
#line 310 "StreamInput.10"
      filterPath = "/json/disconnect";
      acceptResponse = 3;
    }
    else if (content.StartsWith("{\"delete\":{"))
    {
#line 314 "StreamInput.10"
      filterPath = "/json/delete/status";
      acceptResponse = 5;
    }
    else if (content.StartsWith("{\"limit\":{"))
    {
#line 318 "StreamInput.10"
      filterPath = "/json/limit";
      acceptResponse = 2;
    }
    else if (content.StartsWith("{\"scrub_geo\":{"))
    {
#line 322 "StreamInput.10"
      filterPath = "/json/scrub_geo";
      acceptResponse = 4;
    }
    else
      return recX;
    
#line 326 "StreamInput.10"
    oa.SendResult(content, filterPath);
    recX = true;
    
#line 328 "StreamInput.10"
    return recX;
  }

#line 329 "StreamInput.10"
  /// <summary>
  /// Codes 1, 4, 7, 10, 11 and 12 reconnect by calling StreamResults again. Any other code ends the
  /// stream once the current request returns.
  /// </summary>
  private void CheckDisconnectMessage(int dc_code)
  {
    bool noReconnect;
    switch (dc_code)
    {
        case 1:
        case 4:
        case 7:
        case 10:
        case 11:
        case 12:
            noReconnect = false;
            break;
        default:
            noReconnect = true;
            break;
    }

    if (!noReconnect)
      StreamResults();
  }

#line 34 "StreamInput.11"
  /// <summary>
  /// Assembles the operation's info XML from the base class's shared input and schema fragments,
  /// with user fields under the from_user_ prefix.
  /// </summary>
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Stream for status messages.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.StatusSchema(""));
    sb.Append(TwitterConnectorBase.EntitiesSchema(""));
    sb.Append(TwitterConnectorBase.UserSchema("from_user_"));
    sb.Append(TwitterConnectorBase.AuthOutputs);
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.12"
/// <summary>
/// Favorites a status by id with a POST and returns the updated status parsed at /json. Any
/// failure, including a missing id, is rethrown as ApiException.
/// </summary>
class FavoriteCreateOperation: TwitterConnectorBase, ICommand
{
#line 23 "StreamInput.12"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
  
#line 27 "StreamInput.12"
    try 
    { 
#line 31 "StreamInput.12"
      NonStreamResult( Connection.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 34 "StreamInput.12"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
    ItemBag specOne = new ItemBag();
    // Runs before any request is built, so a missing id fails first.
    this.RequireAttribute("id");
  
#line 38 "StreamInput.12"
    String uri = "https://api.twitter.com/1.1/favorites/create.json";
    ConfigureAuthentication();
    
#line 40 "StreamInput.12"
    specOne.Add("id", Connection.Get("id"));
#line 42 "StreamInput.12"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 44 "StreamInput.12"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "POST", uri, specOne,
      null);

    // The builder's filter spec is passed on so the parsed rows follow the request's filters.
    RunJsonQuery(response, "/json", defaultSpec.GetFilterSpec());
  }
  
#line 47 "StreamInput.12"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Adds a favorite based on id.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='id' desc='The id of the status you want to favorite.' required='true'/>");
    sb.Append("<input name='include_entities' desc='Whether or not to include entries.' values='true,false'/>");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.StatusSchema(""));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.13"
/// <summary>
/// Removes a favorite by id in the same way the create operation adds one; only the endpoint
/// differs. The Attributes call is made on ainput, which is the same object as Connection.
/// </summary>
class FavoriteDestroyOperation: TwitterConnectorBase, ICommand
{
#line 23 "StreamInput.13"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
  
#line 27 "StreamInput.13"
    try 
    { 
#line 31 "StreamInput.13"
      NonStreamResult( ainput.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 34 "StreamInput.13"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
    ItemBag specOne = new ItemBag();
    this.RequireAttribute("id");
  
#line 38 "StreamInput.13"
    String uri = "https://api.twitter.com/1.1/favorites/destroy.json";
    ConfigureAuthentication();
    
#line 40 "StreamInput.13"
    specOne.Add("id", Connection.Get("id"));
#line 42 "StreamInput.13"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 44 "StreamInput.13"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "POST", uri, specOne,
      null);

    RunJsonQuery(response, "/json", defaultSpec.GetFilterSpec());
  }
  
#line 47 "StreamInput.13"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Removes a favorite based on id.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='id' desc='The id of the status you want to remove from your favorites.' required='true'/>");
    sb.Append("<input name='include_entities' desc='Whether or not to include entries.' values='true,false'/>");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.StatusSchema(""));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.14"
/// <summary>
/// Lists favorites page by page. As the IResumable, it supplies the next page token through
/// SetNextPage.
/// </summary>
class FavoritesListOperation: TwitterConnectorBase, ICommand, IResumable
{
#line 23 "StreamInput.14"
  public void Execute(IOperationContext ainput )
  {
    Connection = ainput;
  
#line 27 "StreamInput.14"
    try 
    { 
#line 31 "StreamInput.14"
      NonStreamResult( Connection.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }

#line 34 "StreamInput.14"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
    string responseBody;

#line 38 "StreamInput.14"
    ConfigureAuthentication();
    string uri = "https://api.twitter.com/1.1/favorites/list.json";

#line 41 "StreamInput.14"
    ItemBag specOne = new ItemBag();

#line 43 "StreamInput.14"
    // min_id is sent as since_id. A nextpagetoken takes the place of max_id, so the paging token
    // always wins over a max_id given directly.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("min_id")))
      specOne.Add("since_id", Connection.Get("min_id"));
    if (!StringHelper.IsNullOrEmpty(Connection.Get("nextpagetoken")))
      specOne.Add("max_id", Connection.Get("nextpagetoken"));
    else if (!StringHelper.IsNullOrEmpty(Connection.Get("max_id")))
      specOne.Add("max_id", Connection.Get("max_id"));
  
#line 45 "StreamInput.14"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("user_id")))
      specOne.Add("user_id", Connection.Get("user_id"));
#line 47 "StreamInput.14"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("user_screen_name")))
      specOne.Add("user_screen_name", Connection.Get("user_screen_name"));
#line 49 "StreamInput.14"
    // include_entities is sent only when it is exactly "true"; any other value leaves the
    // parameter out.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("include_entities")) && Connection.Get("include_entities").Equals("true"))
      specOne.Add("include_entities", Connection.Get("include_entities"));
#line 50 "StreamInput.14"
    // Full tweet text is requested, with up to 200 favorites per page.
    specOne.Add("tweet_mode", "extended");
    specOne.Add("count", "200");

#line 53 "StreamInput.14"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    
    responseBody = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri,
      specOne, null);

    // Passing this operation as the resumable lets RunPagedQuery call SetNextPage for the next
    // page token.
    this.RunPagedQuery(responseBody, "/json",
      defaultSpec.GetFilterSpec(), this);
}
  
#line 57 "StreamInput.14"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info " +
      "desc='Retrieves the favorites for a given user or the authenticated user if none is specified.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='min_id' desc='Returns results with an ID greater than (that is, more recent than) the specified ID.' />");
    sb.Append("<input name='max_id' desc='Returns results with an ID less than (that is, older than) or equal to the specified ID.' />");
    sb.Append("<input name='user_id' desc='The id of the user to return results for.' />");
    sb.Append("<input name='screen_name' desc='The screen name of the user to return results for.' />");
    sb.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use max_id.' />");
    sb.Append("<input name='include_entities' desc='When set to true, each tweet will include a node called \"entities,\". This node offers a variety of metadata about the tweet in a discreet structure, including: user_mentions, urls, and hashtags.' values='true,false' default='false' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.EntitiesSchema(""));
    sb.Append(TwitterConnectorBase.StatusSchema(""));
    sb.Append(TwitterConnectorBase.UserSchema("from_user_"));
    sb.Append(TwitterConnectorBase.PlaceSchema("place_"));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }

#line 74 "StreamInput.14"
  /// <summary>
  /// The next page token is the current item's id minus 1, so an id of 1000 gives "999", which goes
  /// back as max_id to skip the item already returned. An id that does not parse gives "-1".
  /// </summary>
  public void SetNextPage(IOperationContext output)
  {
    output.CurrentItem().Set("nextpage", ""+((StringHelper.ToLong(output.CurrentItem().Get("id"), 0L) - 1L)));
    output.Close();
  }

#line 79 "StreamInput.14"
  public void OnResponse(IResultSink<ExecutionContext2> array)
  {
  }
}

#line 1 "StreamInput.15"
/// <summary>
/// Looks up places near a required latitude and longitude and returns the places found at
/// /json/result/places.
/// </summary>
class ReverseGeocodeOperation: TwitterConnectorBase, ICommand
{
#line 23 "StreamInput.15"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
  
#line 27 "StreamInput.15"
    try 
    { 
#line 31 "StreamInput.15"
      NonStreamResult( ainput.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 34 "StreamInput.15"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
    ConfigureAuthentication();

#line 37 "StreamInput.15"
    // A missing lat or long fails here, before any parameters are built.
    this.RequireAttribute("lat");
    this.RequireAttribute("long");

#line 41 "StreamInput.15"
    string lat = Connection.Get("lat");
    string _long = Connection.Get("long");
    string granularity = Connection.Get("granularity");
    string accuracy = Connection.Get("accuracy");
    string max_results = Connection.Get("max_results");

#line 43 "StreamInput.15"
    String uri = "https://api.twitter.com/1.1/geo/reverse_geocode.json";

#line 45 "StreamInput.15"
    ItemBag specOne = new ItemBag();

#line 47 "StreamInput.15"
    if (!StringHelper.IsNullOrEmpty(lat))
      specOne.Add("lat", lat);
#line 49 "StreamInput.15"
    if (!StringHelper.IsNullOrEmpty(_long))
      specOne.Add("long", _long);
#line 51 "StreamInput.15"
    if (!StringHelper.IsNullOrEmpty(granularity))
      specOne.Add("granularity", granularity);
#line 53 "StreamInput.15"
    if (!StringHelper.IsNullOrEmpty(accuracy))
      specOne.Add("accuracy", accuracy);
#line 55 "StreamInput.15"
    if (!StringHelper.IsNullOrEmpty(max_results))
      specOne.Add("max_results", max_results);

#line 58 "StreamInput.15"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 60 "StreamInput.15"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri, specOne,
      null);

    RunJsonQuery(response, "/json/result/places", 
      defaultSpec.GetFilterSpec());
  }

#line 63 "StreamInput.15"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Given a latitude and a longitude, searches for up to 20 places that can be used as a place_id when updating a status.'>");
    sb.Append(TwitterConnectorBase.NamespaceDeclaration);
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='lat' desc='The latitude to search around. This parameter will be ignored unless it is inside the range -90.0 to +90.0 (North is positive) inclusive. It will also be ignored if there is not a corresponding long parameter.' required='true' />");
    sb.Append("<input name='long' desc='The longitude to search around. The valid ranges for longitude are -180.0 to +180.0 (East is positive) inclusive. This parameter will be ignored if outside that range, if it is not a number, if geo_enabled is disabled, or if there not a corresponding lat parameter.' required='true' />");
    sb.Append("<input name='granularity' desc='This is the minimal granularity of place types to return and must be one of: poi, neighborhood, city, admin or country. If no granularity is provided for the request, neighborhood is assumed.\nSetting this to city, for example, will find places which have a type of city, admin or country. ' />");
    sb.Append("<input name='accuracy' desc='A hint on the \"region\" in which to search. If a number, then this is a radius in meters, but it can also take a string that is suffixed with ft to specify feet. If this is not passed in, then it is assumed to be 0m. ' />");
    sb.Append("<input name='max_results' desc='A hint as to the number of results to return. This does not guarantee that the number of results returned will equal max_results, but instead informs how many \"nearby\" results to return.' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.PlaceSchema(""));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.16"
/// <summary>
/// Searches places by coordinates, IP, query or street address, and returns the places at
/// /json/result/places.
/// </summary>
class GeoSearchOperation: TwitterConnectorBase, ICommand
{
#line 23 "StreamInput.16"
  public void Execute(IOperationContext ainput )
  {
    Connection = ainput;
  
#line 27 "StreamInput.16"
    try 
    { 
#line 31 "StreamInput.16"
      NonStreamResult(Connection.Attributes());
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 34 "StreamInput.16"
  private void NonStreamResult(ExecutionContext2 ainput)
  {
    ConfigureAuthentication();
    string lat = Connection.Get("lat");
    string _long = Connection.Get("long");
    string query = Connection.Get("query");
    string ip = Connection.Get("ip");
    string granularity = Connection.Get("granularity");
    string accuracy = Connection.Get("accuracy");
    string max_results = Connection.Get("max_results");
    string contained_within = Connection.Get("contained_within");
    string attribute_street_address = Connection.Get("attribute_street_address");

#line 38 "StreamInput.16"
    // At least one of attribute_street_address, ip or query is required, or else both lat and
    // long. A lat given without long fails. attribute_street_address is checked here but never
    // added to the request.
    if (StringHelper.IsNullOrEmpty(attribute_street_address)
      && StringHelper.IsNullOrEmpty(ip) && StringHelper.IsNullOrEmpty(query)
      && (StringHelper.IsNullOrEmpty(lat) || StringHelper.IsNullOrEmpty(_long)))
      throw ErrorMessages.CreateException("Geo Search",
        "You must provide valid coordinates, IP address, query, or attributes.", new object[0]);
    
    ItemBag specOne = new ItemBag();

#line 42 "StreamInput.16"
    string uri = "https://api.twitter.com/1.1/geo/search.json";

#line 48 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(lat))
      specOne.Add("lat", lat);
#line 50 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(_long))
      specOne.Add("long", _long);
#line 52 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(query))
      specOne.Add("query", query);
#line 54 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(ip))
      specOne.Add("ip", ip);
#line 56 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(granularity))
      specOne.Add("granularity", granularity);
#line 58 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(accuracy))
      specOne.Add("accuracy", accuracy);
#line 60 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(max_results))
      specOne.Add("max_results", max_results);
#line 62 "StreamInput.16"
    if (!StringHelper.IsNullOrEmpty(contained_within))
      specOne.Add("contained_within", contained_within);

#line 64 "StreamInput.16"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 66 "StreamInput.16"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri, specOne,
      null);

    // A null resumable means no next page handler is supplied for this search.
    RunPagedQuery(response, "/json/result/places", 
      defaultSpec.GetFilterSpec(), null);
  }

#line 69 "StreamInput.16"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Search for places that can be attached to a status/update. Given a latitude and a longitude pair, an IP address, or a name, this request will return a list of all the valid places that can be used as the place_id when updating a status.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='lat' desc='The latitude to search around. This parameter will be ignored unless it is inside the range -90.0 to +90.0 (North is positive) inclusive. It will also be ignored if there is not a corresponding long parameter.' />");
    sb.Append("<input name='long' desc='The longitude to search around. The valid ranges for longitude are -180.0 to +180.0 (East is positive) inclusive. This parameter will be ignored if outside that range, if it is not a number, if geo_enabled is disabled, or if there not a corresponding lat parameter. ' />");
    sb.Append("<input name='query' desc='Free-form text to match against while executing a geo-based query, best suited for finding nearby locations by name. Remember to URL encode the query.' />");
    sb.Append("<input name='ip' desc='An IP address. Used when attempting to fix geolocation based off of the user's IP address. ' />");
    sb.Append("<input name='granularity' desc='This is the minimal granularity of place types to return and must be one of: poi, neighborhood, city, admin or country. If no granularity is provided for the request neighborhood is assumed.\nSetting this to city, for example, will find places which have a type of city, admin or country. ' />");
    sb.Append("<input name='accuracy' desc='A hint on the \"region\" in which to search. If a number, then this is a radius in meters, but it can also take a string that is suffixed with ft to specify feet. If this is not passed in, then it is assumed to be 0m. ' />");
    sb.Append("<input name='max_results' desc='A hint as to the number of results to return. This does not guarantee that the number of results returned will equal max_results, but instead informs how many \"nearby\" results to return.' />");
    sb.Append("<input name='contained_within' desc='This is the place_id which you would like to restrict the search results to. Setting this value means only places within the given place_id will be found.' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.PlaceSchema(""));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.17"
/// <summary>
/// Builds the OAuth user authorization URL and returns it with the request token and secret. It
/// does not derive from the connector base, so it works directly on the context.
/// </summary>
class UserAuthorizationUrlOperation: ICommand
{
#line 26 "StreamInput.17"
  public string GetDescription()
  {
    string retV = "";
    return retV;
  }
  
#line 30 "StreamInput.17"
  public void Execute( IOperationContext ainput )
  {
    TwitterConnector oAuth = new TwitterConnector( ainput );
    string requestUrl = oAuth.Location();
    
#line 33 "StreamInput.17"
    // When a location is set and a state is among the extra parameters, the state moves into the
    // location's query string. That happens only when the location has no "?" yet, for example a
    // location ".../cb" becomes ".../cb?state=xyz". A location that already has a query keeps
    // state among the extra parameters.
    if (!StringHelper.IsNullOrEmpty(requestUrl)
        && oAuth.ExtraParameters().ContainsKey("state"))
    {
#line 36 "StreamInput.17"
      if (requestUrl.IndexOf("?") == -1)
      {
#line 38 "StreamInput.17"
        requestUrl = requestUrl + "?state=" +
          ((string) oAuth.ExtraParameters().Get("state"));
#line 39 "StreamInput.17"
        oAuth.Location(requestUrl);
#line 40 "StreamInput.17"
        oAuth.ExtraParameters().Remove("state");
      }
    }
    
#line 43 "StreamInput.17"
    string uri = OAuthFlow.GetUserAuthorizationURL( oAuth, ainput, true );
    
#line 45 "StreamInput.17"
    // The credentials check comes after the URL call, so that call runs even when the client id or
    // secret is missing.
    if (StringHelper.IsNullOrEmpty(ainput.Get("oauth_client_id"))
        || StringHelper.IsNullOrEmpty(ainput.Get("oauth_client_secret")))
      throw ErrorMessages.CreateException("GetUserAuthorizationURL",
      "The OAuthClientId and OAuthClientSecret connection properties must be specified.", new object[0]);
  
#line 48 "StreamInput.17"
    // The token and secret outputs are read from the OAuth object after the URL call, and Close
    // ends the single output row.
    ainput.SetOutput("url", uri);
    ainput.SetOutput("token", oAuth.Callback());
    ainput.SetOutput("secret_key", oAuth.Source());
    ainput.Close();
  }
}

#line 1 "StreamInput.18"
/// <summary>
/// Returns the lists a user subscribes to, parsed at /json.
/// </summary>
class ListsListOperation: TwitterConnectorBase, ICommand
{
#line 14 "StreamInput.18"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
  
#line 18 "StreamInput.18"
    try 
    { 
#line 22 "StreamInput.18"
      NonStreamResult( Connection.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 25 "StreamInput.18"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
#line 28 "StreamInput.18"
    ConfigureAuthentication();

#line 31 "StreamInput.18"
    String uri = "https://api.twitter.com/1.1/lists/list.json";
    
    // Without subscriber_screen_name or subscriber_id, the call is allowed only when both token
    // and secret_key are set. Otherwise it fails before any request is sent.
    if (StringHelper.IsNullOrEmpty(Connection.Get("subscriber_screen_name")) &&
        StringHelper.IsNullOrEmpty(Connection.Get("subscriber_id")) &&
        (StringHelper.IsNullOrEmpty(Connection.Get("token")) || StringHelper.IsNullOrEmpty(Connection.Get("secret_key"))))
      throw ErrorMessages.CreateException("List All",
        "Either a screen name or user Id must be specified to call this operation with app-only authentication.", new object[0]);
    
    ItemBag specOne = new ItemBag();
    
    // Subscriber inputs map to the endpoint's user_id and screen_name, and both are sent when both
    // are given.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("subscriber_id")))
      specOne.Add("user_id", Connection.Get("subscriber_id"));
    
    if (!StringHelper.IsNullOrEmpty(Connection.Get("subscriber_screen_name")))
      specOne.Add("screen_name", Connection.Get("subscriber_screen_name"));
  
#line 43 "StreamInput.18"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    
    string response;
    
#line 45 "StreamInput.18"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri, specOne,
      null);

    RunJsonQuery(response, "/json", defaultSpec.GetFilterSpec());
  }

#line 47 "StreamInput.18"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Retrieves all the " +
      "lists a user is subscribed to.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='subscriber_id' desc='The ID of the" +
      " user for whom to" +
      " return results for.' />");
    sb.Append("<input name='subscriber_screen_name' desc='The screen name of" +
      " the user for whom to" +
      " return results for.' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.ListSchema(""));
    sb.Append(TwitterConnectorBase.UserSchema("user_"));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.19"
/// <summary>
/// Returns one page of a list's members, parsed at /json/users.
/// </summary>
class ListMembersOperation: TwitterConnectorBase, ICommand
{
#line 14 "StreamInput.19"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;
    
#line 18 "StreamInput.19"
    try 
    { 
#line 22 "StreamInput.19"
      NonStreamResult( Connection.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 25 "StreamInput.19"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
#line 28 "StreamInput.19"
    ConfigureAuthentication();

#line 34 "StreamInput.19"
    String uri = "https://api.twitter.com/1.1/lists/members.json";

#line 38 "StreamInput.19"
    string list_id = Connection.Get("list_id");

    ItemBag specOne = new ItemBag();
    
#line 40 "StreamInput.19"
    if (!StringHelper.IsNullOrEmpty(list_id))
      specOne.Add("list_id", list_id);
#line 42 "StreamInput.19"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("slug")))
      specOne.Add("slug", Connection.Get("slug"));
#line 44 "StreamInput.19"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("owner_screen_name")))
      specOne.Add("owner_screen_name", Connection.Get("owner_screen_name"));
#line 46 "StreamInput.19"
    // owner_user_id is sent under the endpoint's name owner_id.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("owner_user_id")))
      specOne.Add("owner_id", Connection.Get("owner_user_id"));
#line 48 "StreamInput.19"
    // With no paging token, the cursor -1 asks for the first page; a later page passes the token
    // back as the cursor.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("nextpagetoken")))
      specOne.Add("cursor", Connection.Get("nextpagetoken"));
#line 50 "StreamInput.19"
    else
      specOne.Add("cursor", "-1");
#line 52 "StreamInput.19"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("include_entities")))
      specOne.Add("include_entities", Connection.Get("include_entities"));
#line 54 "StreamInput.19"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("skip_status")))
      specOne.Add("skip_status", Connection.Get("skip_status"));

#line 56 "StreamInput.19"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 59 "StreamInput.19"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri, specOne,
      null);

    RunJsonQuery(response, "/json/users",
      defaultSpec.GetFilterSpec());
  }
  
#line 65 "StreamInput.19"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Retrieves all the" +
      " subscribers for a specified list." +
      " Returns 20 results per page.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='list_id' " +
      "desc='The numerical id of the list. Either the list_id or slug/owner" +
      " must be specified.' />");
    sb.Append("<input name='slug' desc='You can identify a list by its slug" +
      " instead of its numerical id. You must also specify the owner if" +
      " specifying the slug.' />");
    sb.Append("<input name='owner_screen_name' " +
      "desc='The screen name of the user who owns the list being requested" +
      " by a slug.' />");
    sb.Append("<input name='owner_user_id' " +
      "desc='The user ID of the user who owns the list being requested" +
      " by a slug.' />");
    sb.Append("<input name='nextpagetoken' " +
      "desc='A universal token representing the next page of results. In" +
      " this instance we use cursor. This breaks the results into pages." +
      " A single page contains 20 members.' />");
    sb.Append("<input name='include_entities' " +
      "desc='When set to either true, t or 1, each tweet will include a" +
      " node called entities.' />");
    sb.Append("<input name='skip_status' desc='When set to either true, t o" +
      "r 1 statuses will not be included in the returned user objects.' " +
      "default='true' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.UserSchema(""));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}

#line 1 "StreamInput.20"
/// <summary>
/// Returns one page of the lists a user is a member of, parsed at /json/lists.
/// </summary>
class ListMembershipsOperation: TwitterConnectorBase, ICommand
{
#line 14 "StreamInput.20"
  public void Execute( IOperationContext ainput )
  {
    Connection = ainput;

#line 18 "StreamInput.20"
    try 
    { 
#line 22 "StreamInput.20"
      NonStreamResult( Connection.Attributes() );
    }
    catch (Exception e) 
    { 
      throw new ApiException(StringHelper.GetMessage(e)); 
    }
  }
  
#line 25 "StreamInput.20"
  private void NonStreamResult( ExecutionContext2 ainput )
  {
#line 28 "StreamInput.20"
    ConfigureAuthentication();

#line 34 "StreamInput.20"
    String uri = "https://api.twitter.com/1.1/lists/memberships.json";

    ItemBag specOne = new ItemBag();

#line 38 "StreamInput.20"
    // member_id and member_screen_name map to user_id and screen_name. With neither given, the
    // request carries only a cursor and any filter.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("member_id")))
      specOne.Add("user_id", Connection.Get("member_id"));
#line 40 "StreamInput.20"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("member_screen_name")))
      specOne.Add("screen_name", Connection.Get("member_screen_name"));
#line 42 "StreamInput.20"
    // The paging token is sent as the cursor, with -1 for the first page when no token is given.
    if (!StringHelper.IsNullOrEmpty(Connection.Get("nextpagetoken")))
      specOne.Add("cursor", Connection.Get("nextpagetoken"));
#line 44 "StreamInput.20"
    else
      specOne.Add("cursor", "-1");
#line 46 "StreamInput.20"
    if (!StringHelper.IsNullOrEmpty(Connection.Get("filter_to_owned_lists")))
      specOne.Add("filter_to_owned_lists", 
        Connection.Get("filter_to_owned_lists"));
  
#line 49 "StreamInput.20"
    RequestInfo reqOne = new RequestInfo( ainput );
    RequestBuilder defaultSpec = new RequestBuilder( reqOne );
    string response;

#line 52 "StreamInput.20"
    response = this.ExecuteRequest(defaultSpec, reqOne, ainput, "GET", uri, specOne,
      null);

    RunJsonQuery(response, "/json/lists",
      defaultSpec.GetFilterSpec());
  }

#line 58 "StreamInput.20"
  public string GetDescription()
  {
    TextBuilder sb = new TextBuilder();
    sb.Append("<mirorel:info desc='Retrieves the lists a specified user is subscribed to in pages of 20 results per page.'>");
    sb.Append(TwitterConnectorBase.AuthInputs);
    sb.Append("<input name='member_id' desc='The ID of the user for whom to return results for.' />");
    sb.Append("<input name='member_screen_name' desc='The screen name of the user for whom to return results for.' />");
    sb.Append("<input name='nextpagetoken' desc='A universal token representing the next page of results. In this instance we use cursor. This breaks the results into pages. A single page contains 20 lists. Provide a value of -1 to begin paging. Provide values as returned in the response body's next_cursor and previous_cursor attributes to page back and forth in the list.' />");
    sb.Append("<input name='filter_to_owned_lists' desc='When set to true, t or 1, will return just lists the authenticating user owns, and the user represented by user_id or screen_name is a member of.' />");
    sb.Append(TwitterConnectorBase.CommonInputs);
    sb.Append(TwitterConnectorBase.ListSchema(""));
    sb.Append(TwitterConnectorBase.UserSchema("owner_"));
    sb.Append("</mirorel:info>");
    return sb.ToString();
  }
}
}

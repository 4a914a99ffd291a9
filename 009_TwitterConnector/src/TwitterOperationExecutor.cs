/*
 * Runs one connector operation for a SQL-style query. Execute checks credentials and builds a
 * source record. A stored procedure is dispatched directly. For a table query, Execute loads the
 * table's columns and lets ResolveOperation rewrite the operation from the inputs present.
 * Non-streaming queries then apply id filters and a row limit and call RunSelect, while the
 * streaming operation goes to StartStreaming. Rows arrive in ReceiveRow and collect in Rows. An
 * open stream is kept in a state store under "iterator" so a later call can resume it. Nearly
 * every step writes to the shared Request, so the order of steps matters.
 */
using System;
using System.Collections.Specialized;

using System.Data;
using System.Data.Common;
using EvdeFen.Sql;


namespace Twitter.Connector{
  internal class TwitterOperationExecutor : TwitterQueryBase, ICommand, IRowReceiver{
    /// <summary>
    /// Most items PollStream writes per call: streampagesize (default 50), forced to 1 when a
    /// positive stream timeout is set.
    /// </summary>
    private int pageSize;
    /// <summary>
    /// Column metadata for the queried table, loaded in Execute before MapColumns, ApplyIdFilters
    /// or the stream filter translation read it.
    /// </summary>
    private EvdeFen.Sql.ColumnInfo[] columns;
    /// <summary>
    /// Open event stream on the streaming path, set to null after a timeout message closes it.
    /// </summary>
    protected internal IEventStream stream;
    /// <summary>
    /// This and the next three fields are streaming filter inputs stamped onto every emitted stream
    /// row, and are null when the request value is empty.
    /// </summary>
    private string follow;
    private string track;
    private string language;
    private string locations;
    /// <summary>
    /// Stream timeout from the request, normalized to 0 when it is zero or negative.
    /// </summary>
    private int streamTimeout;
    /// <summary>
    /// Set only by ResolveOperation for twitterStatusStreaming, and it sends Execute to
    /// StartStreaming instead of RunSelect.
    /// </summary>
    private bool isStreaming = false;
    /// <summary>
    /// Set for home-timeline reads, and it turns on the retweet text merge in ReceiveRow.
    /// </summary>
    private bool isHomeTimeline = false;
    /// <summary>
    /// Stays UNKNOWN on the streaming and stored-procedure paths, so ReceiveRow reports affected
    /// rows only for non-streaming table writes.
    /// </summary>
    private EvdeFen.Sql.StatementType statementType = EvdeFen.Sql.StatementType.UNKNOWN;

    public void Execute(IOperationContext context){
      Initialize(context, true);
      string accessToken = ConnectionHelper.GetAccessToken(Connection);
      string accessTokenSecret =  ConnectionHelper.GetAccessTokenSecret(Connection);
      bool useAppOnlyAuth = false;
      if (!StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("useapponlyauthentication"))){
        useAppOnlyAuth = StringHelper.ParseBoolean(Connection.GetConnectionProperty("useapponlyauthentication"), false);
      }
      string operationName;
      EvdeFen.Sql.SqlStatement statement;
      EvdeFen.Sql.SqlTable table;
      operationName = context.GetInput("operationname");
      // Every operation except the two authorization ones needs credentials: both the token and
      // the secret in user mode, or only the token in app-only mode. For example, app-only mode
      // with a token and an empty secret passes, while user mode with an empty secret throws.
      if (!(operationName.Equals("twitterAuth") || operationName.Equals("twitterGetUserAuthorizationURL"))){
        if ((StringHelper.IsNullOrEmpty(accessToken) || StringHelper.IsNullOrEmpty(accessTokenSecret)) && !useAppOnlyAuth || StringHelper.IsNullOrEmpty(accessToken) && useAppOnlyAuth){
          throw ErrorMessages.CreateException("Operation", "Authentication is required in all requests to Twitter. Please set the OAuth connection properties.", new object[0]);
        }
      }
      // When the DevEnvironment input is set, SearchTerms becomes mandatory.
      if (!StringHelper.IsNullOrEmpty(base.Context.GetInput("DevEnvironment"))) {
        if (StringHelper.IsNullOrEmpty(base.Context.GetInput("SearchTerms"))) {
          throw ErrorMessages.CreateException("500", "SearchTerms must be specified.", new object[0]);
        }
      }
      base.SourceRecord = base.Context.NewRecord();
      // A '*' anywhere in the pseudocolumns input copies the default settings onto the new source
      // record.
      if (!StringHelper.IsNullOrEmpty(context.GetInput("pseudocolumns")) && context.GetInput("pseudocolumns").IndexOf('*') != -1) {
        ConnectionHelper.CopyDefaultSettings(base.SourceRecord, base.Context);
      }
      if (Query.IsStoredProcedure()) {
        // The procedure name compared here is the raw operationname input, while the run itself
        // uses OperationName.
        RunStoredProcedure(operationName);
      }
      else {
        statement = Query.GetStatement();
        table = statement.GetTable();
        // Columns must be loaded before ResolveOperation and the later steps, all of which depend
        // on them through MapColumns or the filter translation.
        columns = ColumnResolver.GetColumns(Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
        // ResolveOperation may set OperationName and request values, and it returns the key
        // ApplyIdFilters writes under; the streaming operation returns an empty string.
        operationName = ResolveOperation(context, accessToken, accessTokenSecret, operationName);
                if (!this.isStreaming) {
          // The statement type is captured before rows come back, so ReceiveRow can tell writes
          // from reads.
          statementType = Query.GetStatementType();
          ApplyIdFilters(operationName);
          ApplyRowLimit();
          RunSelect();
        }
        else {
          StartStreaming();
        }
      }
    }

      private void StartStreaming() {
        // A missing stream timeout becomes 0, and a missing page size becomes 50.
        streamTimeout = StringHelper.ToInt(this.Request.GetValue("streamtimeout"), 0);
        this.pageSize = StringHelper.ToInt(this.Request.GetValue("streampagesize"), 50);
        this.follow = StringHelper.IfEmpty(this.Request.GetValue("Follow"), (string)null);
        this.track = StringHelper.IfEmpty(this.Request.GetValue("Track"), (string)null);
        this.language = StringHelper.IfEmpty(this.Request.GetValue("Language"), (string)null);
        this.locations = StringHelper.IfEmpty(this.Request.GetValue("Locations"), (string)null);
        // Mapping runs with throwaway collections, only for what it writes into Request: xpath
        // maps, metrics and default values.
        MapColumns(new StringCollection<string>(), new ItemBag());
        this.Request.SetValue("timeout", "0");
        this.Request.SetValue("streamtype", "public");
        // A positive timeout makes each call emit a single row. For example, streamtimeout=30 with
        // streampagesize=50 gives pageSize 1.
        if (this.streamTimeout <= 0) {
          this.streamTimeout = 0;
        } else {
          this.Request.SetValue("streampagesize", "1");
          pageSize = 1;
        }

        try {
          // The state store carries the open stream between calls.
          IStateStore store = (IStateStore)base.Context.GetObject("statestore");
          StreamHolder holder = (StreamHolder)store.Get("iterator");
          // An existing stream with no rows@next value in the request returns at once and emits
          // nothing.
          if (holder != null && StringHelper.IsNullOrEmpty(Request.GetValue("rows@next"))) {
            return;
          }
          // A continuation polls the stored stream only while it still has items; otherwise the
          // call emits nothing.
          if (holder != null) {
            if (holder.Stream.HasNext()) {
              this.stream = holder.Stream;
              PollStream();
            }
          }
          else {
            // First call: the WHERE clause is translated into name/value filters, and each one is
            // passed as a parameter name and value pair to the filter stream.
            SqlOptions.SetDetailedTranslation(true);
            ItemBag filters = SqlOptions.TranslateStatement(Query.GetStatement(), Parameters, new ColumnSource(columns));
            Cursor cursor = filters.GetCursor();
            while (cursor.MoveNext()){
              string name = (string)cursor.GetCurrent();
              string value = (string)filters.Get(name);
              this.Request.SetValue("parameter:name#", name);
              this.Request.SetValue("parameter:value#", value);
            }

            // A positive LIMIT from the query is passed on to the stream request.
            int limit = Query.GetSelect().GetLimit();
            if (limit > 0) {
              this.Request.SetValue("limit", limit + "");
            }

            this.Request.SetValue("streamtimeout", this.streamTimeout + "");
            this.Request.SetValue("usehttpkeepalive", "false");
            stream = base.Context.OpenStream((ICommand)new FilterStreamOperation(), this.Request);
            this.stream.SetTimeout(this.streamTimeout);
            // The stream hands over one item at a time, and pageSize decides how many of them
            // PollStream writes per call.
            stream.SetPageSize(1);

            // The holder is stored before polling, so the next call finds it under "iterator".
            holder = new StreamHolder();
            holder.Stream = this.stream;
            store.Set("iterator", holder);
            PollStream();
          }
        } catch (ConnectorException ex) {
          // A message containing "timeout", in any case, ends streaming quietly by closing and
          // dropping the stream, while any other connector error is rethrown.
          if (StringHelper.GetMessage(ex).ToLower().Contains("timeout")) {
            if (this.stream != null) {
              this.stream.Close();
            }
            this.stream = null;
          }
               else {
               throw ex;
               }
        }
      }
      /// <summary>
      /// Maps the requested operation and the inputs present onto a concrete endpoint by setting
      /// OperationName and copying inputs into Request. Each branch checks its inputs in order, and
      /// the first non-empty one wins. Combinations that need user tokens are rejected. The
      /// returned name is the original input, except that streaming returns an empty string and a
      /// favorites read with an id returns twitterStatusShow.
      /// </summary>
      private string ResolveOperation(IOperationContext context, string accessToken, string accessTokenSecret, string operationName) {
        string result;
        // Streaming returns before every other rewrite and check below.
        if (operationName.Equals("twitterStatusStreaming")) {
          isStreaming = true;
          result = "";
          return result;
        } else if (operationName.Equals("twitterStatusHomeTimeline")) {
          isHomeTimeline = true;
          // Inputs are checked in this order: id, user, list, search terms from the input, then
          // search terms from the connection. For example, both screen_name and searchterms give a
          // user timeline. With no match and user tokens present, OperationName is left as it was;
          // without user tokens the call throws.
          if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) { // return one status
            this.OperationName = "twitterStatusShow";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("user_id")) || !StringHelper.IsNullOrEmpty(context.GetInput("screen_name"))) {
            this.OperationName = "twitterStatusUserTimeline";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("from_user_screen_name"))) {
            // from_user_* inputs are copied into the screen_name or user_id request fields that
            // the user-timeline endpoint reads.
            this.Request.SetValue("screen_name", context.GetInput("from_user_screen_name"));
            this.OperationName = "twitterStatusUserTimeline";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("from_user_id"))) {
            this.Request.SetValue("user_id", context.GetInput("from_user_id"));
            this.OperationName = "twitterStatusUserTimeline";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("list_id")) || !StringHelper.IsNullOrEmpty(context.GetInput("slug")) && (!StringHelper.IsNullOrEmpty(context.GetInput("owner_user_id")) || !StringHelper.IsNullOrEmpty(context.GetInput("owner_screen_name")))) {
            this.OperationName = "twitterListStatuses";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("searchterms"))) {
            this.OperationName = "twitterSearch";
          } else if (!StringHelper.IsNullOrEmpty(ConnectionHelper.GetSearchTerms(Connection))) {
            this.Request.SetValue("searchterms", ConnectionHelper.GetSearchTerms(Connection));
            this.OperationName = "twitterSearch";
          } else if (StringHelper.IsNullOrEmpty(accessToken) || StringHelper.IsNullOrEmpty(accessTokenSecret)) {
            throw ErrorMessages.CreateException("Operation", "You must specify the SearchTerms, User, or List fields to retrieve Tweets with application-only authentication.", new object[0]);
          }

        } else if (operationName.Equals("twitterStatusUpdate")) {
          // An id or a retweetid turns a status update into a retweet, and retweetid is copied
          // into id.
          if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            this.OperationName = "twitterStatusRetweet";
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("retweetid"))) {
            this.Request.SetValue("id", context.GetInput("retweetid"));
            this.OperationName = "twitterStatusRetweet";
          }
        } else if (operationName.Equals("twitterDirectMessageSent") || operationName.Equals("twitterDirectMessageList")) {
          if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            this.OperationName = "twitterDirectMessageGet";
          }
        } else if (operationName.Equals("twitterStatusRetweetsOfMe")) {
          if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            this.OperationName = "twitterStatusRetweetsId";
          }

        } else if (operationName.Equals("twitterUserLookup")) {
          // With no identifying input at all, a fixed screen name is looked up. An id is passed as
          // user_id, and search terms from the input or the connection switch to user search.
          if (StringHelper.IsNullOrEmpty(context.GetInput("user_id")) && StringHelper.IsNullOrEmpty(context.GetInput("screen_name")) && StringHelper.IsNullOrEmpty(context.GetInput("id")) && StringHelper.IsNullOrEmpty(context.GetInput("searchterms"))) {
            this.Request.SetValue("screen_name", "twitter");
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            this.Request.SetValue("user_id", context.GetInput("id"));
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("searchterms"))) {
            OperationName = "twitterUserSearch";
          } else if (!StringHelper.IsNullOrEmpty(ConnectionHelper.GetSearchTerms(Connection))) {
            this.Request.SetValue("searchterms", ConnectionHelper.GetSearchTerms(Connection));
            this.OperationName = "twitterUserSearch";
          }

        } else if (operationName.Equals("twitterListAll")){
            // Same precedence as the list check above: id alone, or slug with an owner. Without
            // these, a member gives memberships, and with no subscriber either, app-only mode
            // throws.
            if (!StringHelper.IsNullOrEmpty(context.GetInput("id")) || !StringHelper.IsNullOrEmpty(context.GetInput("slug")) && (!StringHelper.IsNullOrEmpty(context.GetInput("owner_user_id")) || !StringHelper.IsNullOrEmpty(context.GetInput("owner_screen_name")))) {
              this.OperationName = "twitterListShow";
            } else if (!StringHelper.IsNullOrEmpty(context.GetInput("member_id")) || !StringHelper.IsNullOrEmpty(context.GetInput("member_screen_name"))) {
              this.OperationName = "twitterListMemberships";
            } else if ((StringHelper.IsNullOrEmpty(context.GetInput("subscriber_id")) && StringHelper.IsNullOrEmpty(context.GetInput("subscriber_screen_name"))) && (StringHelper.IsNullOrEmpty(accessToken) || StringHelper.IsNullOrEmpty(accessTokenSecret))) {
              throw ErrorMessages.CreateException("Operation", "You must specify the Subscriber, Member, Owner, or ListId fields to retrieve Lists with application-only authentication.", new object[0]);
            }

        } else if (operationName.Equals("twitterUserFollowers") || operationName.Equals("twitterUserFollowing") || operationName.Equals("twitterUserFollow")) {
          // Following_* inputs win over Followers_Of_* ones, and ids win over screen names; all of
          // them land in the same user_id or screen_name request field.
          if (!StringHelper.IsNullOrEmpty(context.GetInput("Following_User_Id"))) {
            this.Request.SetValue("user_id", context.GetInput("Following_User_Id"));
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("Followers_Of_User_Id"))) {
            this.Request.SetValue("user_id", context.GetInput("Followers_Of_User_Id"));
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("Following_Screen_Name"))) {
            this.Request.SetValue("screen_name", context.GetInput("Following_Screen_Name"));
          } else if (!StringHelper.IsNullOrEmpty(context.GetInput("Followers_Of_Screen_Name"))) {
            this.Request.SetValue("screen_name", context.GetInput("Followers_Of_Screen_Name"));
          } else if (StringHelper.IsNullOrEmpty(accessToken) || StringHelper.IsNullOrEmpty(accessTokenSecret)) {
            throw ErrorMessages.CreateException("Operation", "Either a screen name or user Id must be specified to call this operation with app-only authentication.", new object[0]);
          }

        } else if (operationName.Equals("twitterUserUnfollow")) {
          if(!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            this.Request.SetValue("user_id", context.GetInput("id"));
          }
        }
      
        // These five operations are refused unless both the token and the secret are set.
        if ((operationName.Equals("twitterStatusMentions") || operationName.Equals("twitterFavoritesGet") || operationName.Equals("twitterDirectMessageSent") || operationName.Equals("twitterDirectMessageList") || operationName.Equals("twitterStatusRetweetsOfMe")) && (StringHelper.IsNullOrEmpty(accessToken) || StringHelper.IsNullOrEmpty(accessTokenSecret)))
        {
            throw ErrorMessages.CreateException("Operation", "You must use user authentication to interact with this table.", new object[0]);
        }

        // Only the returned key changes here; OperationName keeps the favorites endpoint.
        if (operationName.Equals("twitterFavoritesGet")) {
          if (!StringHelper.IsNullOrEmpty(context.GetInput("id"))) {
            operationName = "twitterStatusShow";
          }
        } else if((operationName.Equals("twitterListMembers") || operationName.Equals("twitterListSubscribers")) && StringHelper.IsNullOrEmpty(context.GetInput("list_id"))){
            // List members or subscribers with no list_id fall back to a fixed list id.
            this.Request.SetValue("list_id", "2031945");
        }

        result = operationName;
        return result;
      }


      /// <summary>
      /// UploadMedia runs its own endpoint and emits directly. Any other procedure runs
      /// OperationName into a cleared Rows through ReceiveRow, and the parameterless Execute is
      /// then called.
      /// </summary>
      private void RunStoredProcedure(string procedureName) {
        if (procedureName.Equals("UploadMedia")) {
          this.Context.RunAndEmit((ICommand)new MediaUploadEndpoint(), this.Request);
        } else {
          this.Rows.Clear();
          this.Request.SetValue("user", "");
          this.Request.SetValue("password", "");
          ((ContextWrapper)this.Context).Run(CreateOperation(this.OperationName), this.Request, (IRowReceiver)this, this.Context.NewRecord());
          Execute();
        }
      }
      /// <summary>
      /// MapColumns fills the request maps and produces the column map and reflected column list
      /// that FetchPages uses. Rows is cleared before the run, so only this run's rows are paged.
      /// </summary>
      private void RunSelect() {
        StringCollection<string> reflectedColumns = new StringCollection<string>();
        ItemBag columnMap = new ItemBag();
        ExecutionContext2 record = this.Context.NewRecord();
        record.SetValue("query:table", this.Query.GetStatement().GetTableName());
        record.SetValue("sysresults", "TRUE");
        record.SetValue("connectionobject", this.Connection.GetConnectionProperty("connectionobject"));
        MapColumns(reflectedColumns, columnMap);
        this.Request.SetValue("aggregateformat", "XML");
        this.Rows.Clear();
        this.Request.SetValue("user", "");
        this.Request.SetValue("password", "");
        // The connection's ispremiumtwitter property is copied onto the request as it stands.
        this.Request.SetValue("ispremiumtwitter", this.Connection.GetConnectionProperty("ispremiumtwitter"));
        ((ContextWrapper)this.Context).Run(CreateOperation(this.OperationName), this.Request, (IRowReceiver)this, this.Context.NewRecord());
        FetchPages(columnMap, reflectedColumns);
      }

      /// <summary>
      /// Walks every column once. Columns with an xpath add an xpath and name pair to the aggregate
      /// or element request keys. The output name (outputname, or else the column name) keys
      /// columnMap in lower case, except for pseudo columns or when DevEnvironment is set.
      /// </summary>
      private void MapColumns(StringCollection<string> reflectedColumns, ItemBag columnMap) {
        TextBuilder metrics = new TextBuilder();
        for (int index = 0; index < this.columns.Length; index++) {
          string xpath = this.columns[index].GetExtraInfo("other:relativexpath");
          if (!StringHelper.IsNullOrEmpty(xpath)) {
            if (StringHelper.ParseBoolean(this.columns[index].GetExtraInfo("other:isaggregate"), false)) {
              this.Request.SetValue("aggregatexpaths#", xpath);
              this.Request.SetValue("aggregatenames#", this.columns[index].GetColumnName());
            } else {
              this.Request.SetValue("elementmapxpaths#", xpath);
              this.Request.SetValue("elementmapnames#", this.columns[index].GetColumnName());
            }
            
          }
          string outputName = this.columns[index].GetColumnName();
          if(!StringHelper.IsNullOrEmpty(this.columns[index].GetExtraInfo("other:outputname"))){
            outputName = this.columns[index].GetExtraInfo("other:outputname");
          }
          bool isPseudoColumn = StringHelper.ParseBoolean(this.columns[index].GetExtraInfo("IsPseudoColumn"), false);
          if (!isPseudoColumn && StringHelper.IsNullOrEmpty(this.Context.GetInput("DevEnvironment"))) {
            columnMap.Add(outputName.ToLower(), this.columns[index]);
          }
          // Columns with reflectvalue true are listed for FetchPages.
          if (!StringHelper.IsNullOrEmpty(this.columns[index].GetExtraInfo("other:reflectvalue")) && StringHelper.ParseBoolean(this.columns[index].GetExtraInfo("other:reflectvalue"), false)) {
            reflectedColumns.Add(this.columns[index].GetColumnName());
          }
          if (StringHelper.ParseBoolean(this.columns[index].GetExtraInfo("other:metric"), false)) {
            // Builds a comma list of metric output names. For example, metric columns a and b give
            // "a,b"; with none, metrics is set to an empty string.
            metrics.Append(metrics.Length() == 0 ? outputName : "," + outputName);
          }
          // A column default fills the request only when the caller supplied no value under that
          // output name.
          if (!StringHelper.IsNullOrEmpty(this.columns[index].GetExtraInfo("other:default")) && StringHelper.IsNullOrEmpty(this.Request.GetValue(outputName))) {
            this.Request.SetValue(outputName, this.columns[index].GetExtraInfo("other:default"));
          }
        }
        this.Request.SetValue("metrics", metrics.ToString());
      }

      /// <summary>
      /// Without pushdown, the row limit is set to 0. For a SELECT with enhanced SQL off or no
      /// WHERE clause, the query's LIMIT can lower RowLimit. RowLimit 100 with LIMIT 20 gives 20,
      /// LIMIT 200 keeps 100, and a RowLimit of 0 or less takes LIMIT as it is.
      /// </summary>
      private void ApplyRowLimit() {
        if (!this.SqlOptions.IsPushdownSupported()) {
          this.RowLimit = 0;
        } else if (this.Query.GetStatementType() == EvdeFen.Sql.StatementType.SELECT) {
          if (!this.Connection.GetBooleanProperty("supportenhancedsql", true) || this.Query.GetSelect().GetCriteria() == null) {
            if (this.RowLimit > 0) {
              if (this.Query.GetSelect().GetLimit() > 0 && this.Query.GetSelect().GetLimit() < this.RowLimit) {
                this.RowLimit = this.Query.GetSelect().GetLimit();
              }
            } else {
              this.RowLimit = this.Query.GetSelect().GetLimit();
            }
          }
        }
      }

      /// <summary>
      /// Filter names are parsed as column[operator]. Only id filters are used: id &gt; or &gt;=
      /// 500 sets min_id=500, and &lt; or &lt;= sets max_id. Every id filter, equality included,
      /// also sets the request key named by the given operation name to the value.
      /// </summary>
      private void ApplyIdFilters(string key) {
        ItemBag filters = this.SqlOptions.TranslateStatement(this.Query.GetStatement(), this.Parameters, new ColumnSource(this.columns));
        Cursor cursor = filters.GetCursor();
        while (cursor.MoveNext()) {
          string name = (string)cursor.GetCurrent();
          string value = (string)filters.Get(name);
          string column = StringHelper2.Substring(name, 0, name.IndexOf('['));
          string comparison = StringHelper2.Substring(name, name.IndexOf('[') + 1, name.IndexOf(']'));
          if (column.Equals("id")) {
            if (comparison.Equals(">") || comparison.Equals(">=")) {
              this.Request.SetValue("min_id", value);
            } else if (comparison.Equals("<") || comparison.Equals("<=")) {
              this.Request.SetValue("max_id", value);
            }
            this.Request.SetValue(key, value);
          }
        }
      }
      public void ReceiveRow(ExecutionContext2 row) {
        if (this.isHomeTimeline) {
          if (!StringHelper.IsNullOrEmpty(row.GetValue("retweeted_status_full_text"))) {
            string fullText = row.GetValue("full_text");
            fullText = StringHelper2.Substring(fullText, 0, fullText.IndexOf(":") + 1) + " " + row.GetValue("retweeted_status_full_text");
            row.SetValue("full_text", fullText);
          }
        }
        // For INSERT, UPDATE and DELETE, each returned row sets @affectedrows to 1 and advances
        // the context before the row is added to Rows.
        if (this.statementType == EvdeFen.Sql.StatementType.INSERT || this.statementType == EvdeFen.Sql.StatementType.UPDATE || this.statementType == EvdeFen.Sql.StatementType.DELETE) {
          this.Context.SetOutput("@affectedrows", "1");
          this.Context.Next();
        }
        this.Rows.Add(row);
      }
     /// <summary>
     /// Writes up to pageSize stream items to the context. Each item is stamped with a fresh
     /// rows@next token, the value StartStreaming looks for in the request to continue, and with
     /// the current filter inputs.
     /// </summary>
     public void PollStream() {
        int count = 0;
        while (this.stream.HasNext() && count < this.pageSize) {
          count++;
          this.stream.Current().SetValue("rows@next", StringHelper.NewToken() + "|" + StringHelper.NewToken());
          this.stream.Current().SetValue("track", this.track);
          this.stream.Current().SetValue("follow", this.follow);
          this.stream.Current().SetValue("language", this.language);
          this.stream.Current().SetValue("locations", this.locations);
          this.stream.WriteCurrent(this.Context);
        }
      }
      /// <summary>
      /// Returns the command's input and output description as an info markup string.
      /// </summary>
      public string GetMirorelInfo() {
        TextBuilder info = new TextBuilder();
        info.Append("<mirorel:info                     desc='Performas a TwitterOps Operation.'>");
        info.Append("<input name='operationname'   desc='The name of the TwitterOps operation being performed.' required='true' />");
        info.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
        info.Append("<output name='id'             desc='Id of the returned entity.' />");
        info.Append("<output name='*'              desc='Entities may be returned with many values.' />");
        info.Append("</mirorel:info>");
        string result = info.ToString();
        return result;
        }
    }
}

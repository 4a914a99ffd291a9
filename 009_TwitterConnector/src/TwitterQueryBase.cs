/*
 * Shared plumbing for the connector's query commands. Initialize must run first: it pulls the
 * connection, parsed query and parameters from the context, builds the outgoing Request from the
 * inputs and connection settings, and reads flags, the row limit, the operation name and paging
 * state. CreateOperation maps an operation name to a new command object. FetchPages turns the
 * records buffered in Rows into output rows by merging SourceRecord values, echoed inputs and
 * mapped columns. While the row limit allows more rows, it also writes a rows@next continuation of
 * the form cursor|count.
 */
using System;
using System.Data.Common;

using EvdeFen.Sql;

namespace Twitter.Connector {
  /// 
  /// <summary>Provides request execution logic for the TwitterConnection Ado.Net connector.</summary>
  ///<remarks>Reads the inputs of a query into a request, picks the operation to run
  ///and writes the returned records as rows.</remarks>
  ///
  internal class TwitterQueryBase  {
    /// <summary>
    /// Values copied into every output row by FetchPages. A subclass has to set this before
    /// FetchPages runs, because it is read without a null check.
    /// </summary>
    protected internal ExecutionContext2 SourceRecord;
    protected internal FilterTranslator SqlOptions;


    /// <summary>
    /// Buffered result records, turned into output rows in order.
    /// </summary>
    protected internal ItemList Rows = new ItemList();
    protected internal IOperationContext Context = null;
    protected internal ExecutionContext2 Request = null;
    protected internal ConnectionInfo Connection = null;
    protected internal EvdeFen.Sql.SqlParser Query;
    protected internal EvdeFen.Sql.QueryParameterCollection Parameters;

    protected internal string OperationName = "";
    /// <summary>
    /// Maximum number of rows across all pages. 0, the value used when no limit input is given,
    /// means unlimited.
    /// </summary>
    protected internal int RowLimit = 0;
    /// 
    /// <summary>Bootstraps the parameters of a query into ADO.Net datasource</summary>
    ///<param name="context">The operation context holding the connection, the query and its inputs.</param>
    ///<param name="requireOperation">Whether an operation is expected.</param>
    protected internal void Initialize(IOperationContext context, bool requireOperation) {
        this.Context = context;
        this.SqlOptions = new FilterTranslator();

        // These context objects are cast directly, so each must have the expected type, and a
        // missing one leaves the field null.
        this.Connection = (ConnectionInfo) context.GetObject("connection");
        Query = (EvdeFen.Sql.SqlParser) context.GetObject("query");
        Parameters = (EvdeFen.Sql.QueryParameterCollection) context.GetObject("parameters");

        this.Request = context.NewRecord();
        StringHelper.CopyValues(context.GetExecutionContext(), this.Request, false);
        StringHelper.SetErrorPaths(this.Request, ErrorPaths.ErrorMessagePaths, ErrorPaths.ErrorCodePaths, ErrorPaths.DuplicateErrorCodePaths, ErrorPaths.UnavailableCodes, "EQUALS");
        ConnectionHelper.ApplyConnectionSettings(context, this.Request);
        SqlOptions.SetEnhancedSqlSupport(StringHelper.ParseBoolean(this.Request.GetValue("SupportEnhancedSQL"), true));

        if (!StringHelper.IsNullOrEmpty(context.GetInput("include_entities"))) {
          // Only true, t or 1, in any letter case, switch entities on. Any other value leaves
          // include_entities unset rather than sending false.
          var includeEntities = context.GetInput("include_entities").ToLower();
          if (includeEntities.Equals("true") || includeEntities.Equals("t") || includeEntities.Equals("1")) {
            this.Request.SetValue("include_entities", "true");
          }
        }
				if (!StringHelper.IsNullOrEmpty(context.GetInput("include_retweets"))) {
					// Unlike include_entities, retweets are forwarded either way, as the lowercase
					// text of the parsed flag.
					this.Request.SetValue("include_retweets", StringHelper.FromBool(StringHelper.ParseBoolean(context.GetInput("include_retweets"), true)).ToLower());
				}

				if (!StringHelper.IsNullOrEmpty(context.GetInput("limit"))) {
          // Int32.Parse throws on a non-numeric limit.
          this.RowLimit = Int32.Parse(context.GetInput("limit"));
        } else {
          this.RowLimit = 0;
        }

        this.OperationName = context.GetInput("operationname");

        if (!StringHelper.IsNullOrEmpty(this.Context.GetInput("nextpagetoken"))) {
          this.Request.SetValue("nextpagetoken", this.Context.GetInput("nextpagetoken"));
        }

        // rows@next, written by FetchPages, has the form cursor|count and overrides any plain
        // nextpagetoken input; e.g. "987|40" sets nextpagetoken and the max_id parameter value to
        // 987 and resultsreturned to 40.
        if (!StringHelper.IsNullOrEmpty(this.Context.GetInput("rows@next"))) {
          this.Request.SetValue("nextpagetoken", StringHelper.Split(this.Context.GetInput("rows@next"), "|")[0]);
          this.Request.SetValue("resultsreturned", StringHelper.Split(this.Context.GetInput("rows@next"), "|")[1]);
          this.Request.SetValue("paramnames#", "max_id");
          this.Request.SetValue("paramvalues#", StringHelper.Split(this.Context.GetInput("rows@next"), "|")[0]);
        } else {
          // A first page starts with no results returned.
          this.Request.SetValue("resultsreturned", "0");
        }

        // Only callers passing requireOperation need an operation name. The check comes after the
        // rest of the setup, so an invalid limit fails first.
        if (requireOperation && StringHelper.IsNullOrEmpty(this.OperationName))
          throw ErrorMessages.CreateException("Core", "The OperationName must be specified.", new object[0]);
    }

    /// 
    /// <summary>Returns an instance of the subclass abstraction for the appropriate table</summary>
    ///<param name="name">The name of the operation.</param>
    ///<returns>The operation for the name, or null when the name is unknown.</returns>
    public ICommand CreateOperation(string name) {
      // Matching is exact and case-sensitive. An empty or unrecognised name leaves command null,
      // and each match creates a fresh instance.
      ICommand command = null;
      if (!StringHelper.IsNullOrEmpty(name)) {
        if (name.Equals("twitterAuth")) command = new TwitterAuthCommand();
        else if (name.Equals("twitterAccountSettings")) command = new AccountSettingsConnector();

        else if (name.Equals("twitterDirectMessageDestroy")) command = new DestroyDirectMessageCommand();
        else if (name.Equals("twitterDirectMessageGet")) command = new GetDirectMessageCommand();
        else if (name.Equals("twitterDirectMessageList")) command = new ListDirectMessagesCommand();
        else if (name.Equals("twitterDirectMessageSend")) command = new SendDirectMessageCommand();

        else if (name.Equals("twitterFavoritesCreate")) command = new FavoriteCreateOperation();
        else if (name.Equals("twitterFavoritesDestroy")) command = new FavoriteDestroyOperation();
        else if (name.Equals("twitterFavoritesGet")) command = new FavoritesListOperation();

        else if (name.Equals("twitterGeoSearch")) command = new GeoSearchOperation();
        else if (name.Equals("twitterGetUserAuthorizationURL")) command = new UserAuthorizationUrlOperation();

        else if (name.Equals("twitterListAll")) command = new ListsListOperation();
        else if (name.Equals("twitterListMembers")) command = new ListMembersOperation();
        else if (name.Equals("twitterListMemberships")) command = new ListMembershipsOperation();
        else if (name.Equals("twitterListShow")) command = new ListShowHandler();
        else if (name.Equals("twitterListStatuses")) command = new ListStatusesHandler();
        else if (name.Equals("twitterListSubscribers")) command = new ListSubscribersHandler();

        else if (name.Equals("twitterRateLimitStatus")) command = new RateLimitStatusHandler();

        else if (name.Equals("twitterSearch")) command = new SearchTweetsHandler();

        else if (name.Equals("twitterStatusDelete")) command = new StatusDestroyHandler();
        else if (name.Equals("twitterStatusHomeTimeline")) command = new HomeTimelineHandler();
        else if (name.Equals("twitterStatusMentions")) command = new MentionsTimelineHandler();
        else if (name.Equals("twitterStatusRetweet")) command = new StatusRetweetHandler();
        else if (name.Equals("twitterStatusRetweetsId")) command = new StatusRetweetsHandler();
        else if (name.Equals("twitterStatusRetweetsOfMe")) command = new RetweetsOfMeHandler();
        else if (name.Equals("twitterStatusShow")) command = new StatusShow();
        else if (name.Equals("twitterStatusUpdate")) command = new StatusUpdate();
        else if (name.Equals("twitterStatusUserTimeline")) command = new UserTimeline();

        else if (name.Equals("twitterTrends")) command = new TrendsLookup();
        else if (name.Equals("twitterTweet")) command = new StatusUpdateVariant();

        else if (name.Equals("twitterUserFollow")) command = new FollowUserEndpoint();
        else if (name.Equals("twitterUserFollowers")) command = new FollowersEndpoint();
        else if (name.Equals("twitterUserFollowing")) command = new FriendsEndpoint();
        else if (name.Equals("twitterUserLookup")) command = new UsersLookupEndpoint();
        else if (name.Equals("twitterUserSearch")) command = new UserSearch();
        else if (name.Equals("twitterUserShow")) command = new UserShow();
        else if (name.Equals("twitterUserUnfollow")) command = new UserUnfollow();

				// Ads tables
				else if (name.Equals("twitterAdGetEntity")) command = new AccountEntityCommand();
				else if (name.Equals("twitterAdGetDimensionStats")) command = new AccountStatsCommand();
				else if (name.Equals("twitterAdAvailableAudiences")) command = new AvailableAudiencesConnector();
				else if (name.Equals("twitterAdInsights")) command = new AudienceInsightsCommand();
			}
			return command;
    }

    /// 
    /// <summary>Executes a base command against the service</summary>
    public void Execute() {
      // With no columns and no echoed names, FetchPages copies every record field to the output
      // under its own key.
      this.FetchPages(new ItemBag(), new StringCollection<string>());
    }

    public void FetchPages(ItemBag columns, StringCollection<string> names) {
      // chunks starts at the row count carried in rows@next, so counting and the row limit
      // continue across pages.
      int chunks = 0;
      if (!StringHelper.IsNullOrEmpty(this.Context.GetInput("rows@next"))) {
        chunks = Int32.Parse(StringHelper.Split(this.Context.GetInput("rows@next"), "|")[1]);
      }

      var resultsLeft = true;
      // No continuation is written when the limit cannot admit more rows after this batch; e.g.
      // limit 50, with 20 earlier rows and 30 buffered, gives 0, so rows@next is suppressed.
      if (this.RowLimit > 0 && (this.RowLimit - chunks) - this.Rows.Count() <= 0) {
        resultsLeft = false;
      }
      for (int rowIndex = 0; rowIndex < Rows.Count(); rowIndex++) {

        ExecutionContext2 record = (ExecutionContext2) Rows.Get(rowIndex);
        // Every output row starts with all SourceRecord values.
        string[] sourceKeys = this.SourceRecord.GetNames();
        for (int keyIndex = 0; keyIndex < sourceKeys.Length; keyIndex++) {
          this.Context.SetOutput(sourceKeys[keyIndex], this.SourceRecord.GetValue(sourceKeys[keyIndex]));
        }

        string[] recordKeys = record.GetNames();
        string nextPageIdOrCursor = "";
        // Premium connections take the cursor from the record's next field. Others use the first
        // nextpage value.
        if (StringHelper.ParseBoolean(this.Connection.GetConnectionProperty("IsPremiumTwitter"), false)) {
          nextPageIdOrCursor = record.GetValue("next");
        }
        else
        {
          nextPageIdOrCursor = record.FindValue("nextpage", 0);
        }

        if (!StringHelper.IsNullOrEmpty(nextPageIdOrCursor)) {
          if (resultsLeft) {
            // The continuation count is chunks + 1 at this point; e.g. cursor abc after 20 earlier
            // rows gives abc|21.
            this.Context.SetOutput("rows@next", nextPageIdOrCursor + "|" + (chunks + 1));
          }

        }

        // Each name in names is echoed from the input of the same name.
        for (int index = 0; index < names.Count(); index++) {
          this.Context.SetOutput(names.Get(index), this.Context.GetInput(names.Get(index)));
        }

        for (int index = 0; index < recordKeys.Length; index++) {
          string key = recordKeys[index];
          // Fields with a column definition are written under that column's name. Fields without
          // one are dropped unless no columns were given at all.
          if (columns.ContainsKey(key)) {
            EvdeFen.Sql.ColumnInfo column = (EvdeFen.Sql.ColumnInfo) columns.Get(key);
            string value = record.FindValue(key, 0);
            // Values longer than 10 characters in a column of data type 5 keep only their first 10
            // characters, so a 24-character value becomes its first 10.
            if (column.GetDataType() == 5 && value != null && value.Length > 10) {
              //it's a date, this can break the normalization to date later when we try to serialize
              this.Context.SetOutput(column.GetColumnName(), StringHelper2.Substring(value, 0, 10), 0);
            }
            else {
              this.Context.SetOutput(column.GetColumnName(), value, 0);
            }

          } else if (columns.Count() == 0) {
            this.Context.SetOutput(key, record.FindValue(key, 0), 0);
          }
        }
        // nextpagetoken is written on every row, and is empty when the record has no cursor.
        this.Context.SetOutput("nextpagetoken", nextPageIdOrCursor);

        chunks++;
        this.Context.Next();

        // chunks includes earlier pages, so with limit 50 and 45 rows already returned, only 5
        // more are emitted here.
        if (this.RowLimit > 0 && chunks >= this.RowLimit)
          break;
      }
    }

    private DateTimeValue dateValue = new DateTimeValue();
    protected internal static string[] FilterParameterNames = new string[] { "OpeningBalance", "OpeningDate", "ActiveStatus", "StartModifiedDate", "EndModifiedDate", "StartTxnDate", "EndTxnDate" };
  }
}

/*
 * Runs one read operation against the remote service for a SQL-style query. Execute copies the
 * query filters, selected columns, inputs and connection properties into RequestParams. It then
 * picks an ActiveRequest kind from the RelationType input and runs either once or once per entry
 * in the targets list. Rows come back through CollectResult, because the object passes itself as
 * the sink. The private Prepare methods share the inherited Target, RequestParams and
 * ActiveRequest with the targets and nextPage fields, so their order in Execute matters.
 */
namespace FacebookConnector {
    using System;

	internal class FacebookOperation : ReportRequestBase, IRequestHandler, IResponseSink {
		/// <summary>
		/// Builds the metadata XML for the operation: a required operationname input, wildcard
		/// inputs and outputs, and an id output.
		/// </summary>
		public string GetDescription() {
			TextBuilder sb = new TextBuilder();
			sb.Append("<mirorel:info                     desc='Performs a FacebookOps operation.'>");
			sb.Append("<input name='operationname'   desc='The name of the FacebookOps operation being performed.' required='true' />");
			sb.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
			sb.Append("<output name='id'             desc='Id of the returned entity.' />");
			sb.Append("<output name='*'              desc='Entities may be returned with many values.' />");
			sb.Append("</mirorel:info>");
			string info = sb.ToString();
			return info;
		}

		/// <summary>
		/// Order matters here. Begin comes first, and LoadColumns runs before the Columns loop.
		/// BuildWhere can set Target, so it must run before ValidateTarget and SetTargetAndFormat
		/// read Target. Limits are set before PrepareRelation, and SetLimit leaves an existing
		/// limit alone.
		/// </summary>
		public void Execute(IRequestContext context) {
			Begin(context);
		    string authenticateAsPage;
            EvdeFen.Sql.SqlStatement stmt;
            int i;
            CountingMap<string, string> where;
			// RequestParams is only passed to AccessTokenHelper.x when AccessTokenHelper.y returns
			// true for this connection.
			if (AccessTokenHelper.y(Connection)) {
				AccessTokenHelper.x(Context, Connection, this.RequestParams);
			}
			// Runs before GetTargets so that a target list restored from a rows@next token is
			// kept: GetTargets is only consulted while targets is still null.
			TryReadNextPage(this.RequestParams);
			authenticateAsPage = Connection.GetConnectionProperty("AuthenticateAsPage");
			LoadColumns();
			stmt = Query.GetStatement();
			for (i = 0; i < Columns.x(); i++) {
				RequestParams.wK(Columns.u(i));
			}
			// A defaultid input seeds ID. BuildWhere or a Prepare method can later overwrite it
			// with an id filter.
			if (!(Strings.IsNullOrEmpty(context.GetInput("defaultid"))))
			{
				this.RequestParams.Set("ID", context.GetInput("defaultid"));
			}

			ResumeParams = Context.iX();
			// The condition is true only when PseudoColumns is non-empty and exactly equal to
			// "*=*"; parameters are copied into ResumeParams only then.
			if (!(Strings.IsNullOrEmpty(Connection.GetConnectionProperty("PseudoColumns")) || !Connection.GetConnectionProperty("PseudoColumns").Equals("*=*")))
			{
				ReportRequestBase.CopyParameters(ResumeParams, Context, this.RequestParams);
			}

			where = BuildWhere();
			// A target[=] filter takes precedence over any Target already held.
			if (where.ContainsKey("target[=]")) {
				Target = where.H("target[=]");
			}

			ValidateTarget();
			SetTargetAndFormat();
			// Only filled from the batch's supported target values when no resumed target list
			// exists.
			if (targets == null)
			{
				targets = GetTargets(stmt.GetTableName(), Batch);
			}

			if (!(targets == null || targets.H() <= 0))
			{
				Target = "foo";
			}

			if (!(Strings.IsNullOrEmpty(context.GetInput("offset"))))
			{
				this.RequestParams.Set("Offset", context.GetInput("offset"));
			}

			// The row limit is read unless the statement has criteria and the Connection.tp check
			// on supportenhancedsql returns true.
			if (!(stmt.GetCriteria() != null && Connection.tp("supportenhancedsql", true)))
			{
				ReadRowLimit();
				if (RowLimit > 0) {
					SetLimit(Context.GetInput("RelationType"), RowLimit);
				}
			}

			// A non-empty Pagesize property goes through the same SetLimit caps, using the
			// RelationType input to pick the cap.
			if (!(Strings.IsNullOrEmpty(Connection.GetConnectionProperty("Pagesize"))))
			{
				SetLimit(Context.GetInput("RelationType"), Connection.S("Pagesize", 0));
			}

			PrepareRelation(authenticateAsPage, where);
			ApplySubRepeatPath(context, where, this.RequestParams, Batch);
			SetAggregateParameters();
		// When targets holds entries, each one is run with the target column and the resume page.
		// Otherwise, tables whose names start with adinsights go through the asynchronous path,
		// all other tables through the throttled one, and the rows are then processed against the
		// filters.
		try {
				if (targets.H() > 0) {
					ExecuteForTargets(targets, this, true, GetTargetColumn(stmt.GetTableName()), where, nextPage);
				} else {
					if(Query.GetSelect().GetTableName().ToLower().StartsWith("adinsights")) {
						ExecuteAsync(where, this);
					} else {
						ExecuteThrottled(this);
					}
					ProcessRows(where, Batch, false);
				}
			} catch (ConnectorException ex) {
				throw new ConnectorException(ex);
			}
		}

		/// <summary>
		/// Reads the rows@next resume input and returns true whenever that input is non-empty. A
		/// token holding TargetList= restores nextPage, when it starts with NextPage=, and the
		/// targets list. Any other token is written into d as the URL to fetch next.
		/// </summary>
		protected internal bool TryReadNextPage(IParameterBag d) {
			bool retVal = false;
			if(!(Strings.IsNullOrEmpty(Context.GetInput("rows@next"))))
			{
				string _nn;
				_nn = Context.GetInput("rows@next");
				// A token without "TargetList=" takes the else branch below.
				if(!(Strings.IsNullOrEmpty(_nn) || !_nn.Contains("TargetList="))) {
					// The '|' cut happens only when '|' appears after the first character.
					if(!(_nn.IndexOf('|')<=0))
					{
							_nn = StringHelper.u(_nn,0,_nn.IndexOf('|'));
					}

					// The constant 9 is the length of "NextPage=", so the offsets below are
					// counted from the end of that prefix.
					if(_nn.StartsWith("NextPage=")) {
						nextPage = StringHelper.u(_nn,9,_nn.IndexOf(';'));
						_nn = StringHelper.V(_nn,9+nextPage.Length+1);
					}

					// The remaining text after the first '=' becomes the target list, so a resumed
					// run continues over the same targets.
					targets = Strings.Lw(Strings.DN(StringHelper.V(_nn,_nn.IndexOf('=')+1),true,','));
				} else {
					d.Set("URL",Strings.Lp(_nn,"|")[0]);
				}

				retVal = true;
			}

			return retVal;
		}

		/// <summary>
		/// Reads the target values that the filter builder reports as supported; the result may be
		/// null or empty, and Execute checks both.
		/// </summary>
		private static ItemList<string> GetTargets(string tableName, FacebookFilterBuilder p) {
			ItemList<string> target =  p.GetSupportedFilterValues("target");
			return target;
		}

		/// <summary>
		/// Expands a SubRepeatPath input that refers to a column as "col." followed by a key. If
		/// the filter builder has several supported values for that key, one indexed SubRepeatPath
		/// entry is stored per value. If it has none, a single path is built from the option value
		/// found in the filters.
		/// </summary>
		private static void ApplySubRepeatPath(IRequestContext h, CountingMap<string, string> p, IParameterBag q, FacebookFilterBuilder r) {

			string subrepeatpath = h.GetInput("SubRepeatPath");

			// Nothing is written unless SubRepeatPath is non-empty and contains "col.".
			if (!(Strings.IsNullOrEmpty(subrepeatpath) || !(subrepeatpath.IndexOf("col.")>-1)))
			{
				// The +4 skips the four characters of "col." so the key starts just after it.
				string key =  StringHelper.V(subrepeatpath,subrepeatpath.IndexOf("col.")+4);

				// A '/' found after the key's first character ends the key, so a path such as
				// col.adset/name gives the key adset.
				if (!(key.IndexOf('/')<=0))
				{
						key = StringHelper.u(key,0,key.IndexOf('/'));
				}

				ItemList<string> rep =  r.GetSupportedFilterValues(key);
				if (!(rep.H() <= 0)) {
				    // Entry j replaces "col."+key with the column key of value j, and is stored
				    // under SubRepeatPath with index j through q.mQ.
				    for (int j = 0; j < rep.H(); j++) {
					    string v = rep.RK(j);
					    string f = ReportRequestBase.ToColumnKey(v);
					    string s = subrepeatpath.Replace ("col." + key, f);
					    q.mQ ("SubRepeatPath", s, j);
				    }
			    } else {
					// With no supported values, the option value for the key, taken from the
					// filters and h.iK(), is turned into a column key and replaces the placeholder
					// once.
					string v = ReportRequestBase.ToColumnKey(ReportRequestBase.GetOptionValue(key, p, h.iK()));
			        subrepeatpath = subrepeatpath.Replace ("col." + key, v);
			        q.Set ("SubRepeatPath", subrepeatpath);
				}
			}
		}

		/// <summary>
		/// Returns "target" for every table name; Execute passes it to ExecuteForTargets as the
		/// target column.
		/// </summary>
		private string GetTargetColumn(string o) {
			return "target";
		}

		/// <summary>
		/// Throws when AccessTokenHelper.b(Connection) is empty. It also throws when the
		/// targetrequired input is exactly "true" and Target is empty. Any other casing of true
		/// does not enforce a target.
		/// </summary>
		private void ValidateTarget() {
			string targetrequired =  "";
			if (!(Strings.IsNullOrEmpty(Context.GetInput("targetrequired"))))
			{
				targetrequired = Context.GetInput("targetrequired");
			}

			if (!(!Strings.IsNullOrEmpty(AccessTokenHelper.b(Connection))))
			{
				throw MessageLocalizer.CreateException("OperationException", "The OAuth Access Token must be specified to perform this operation.", new object[] {});
			}

			if (!(!targetrequired.Equals("true") || !Strings.IsNullOrEmpty(Target)))
			{
				throw MessageLocalizer.CreateException("OperationException", "A target must be specified to perform this operation.", new object[] {});
			}
		}

		/// <summary>
		/// Builds the filter map from the statement and then maps known filters onto request
		/// parameters. Date columns set a from or to bound, id= sets ID, and target= sets Target.
		/// Finally the field list is built from the same filters.
		/// </summary>
		private CountingMap<string, string> BuildWhere() {
			CountingMap<string, string> where =  Batch.BuildFilters(Query.GetStatement(), Parameters, Columns, false);
			KeyCursor keys =  where.M();

			while(keys.wD())
			{
				// Keys follow the column[operator] shape used by lookups such as "id[=]". The
				// column and operator pieces are taken from either side of the '[' and before the
				// ']'.
				string k = (string) keys.wf();
				string v = where.H(k);
				string col = StringHelper.u(k, 0, k.IndexOf('['));
				string op = StringHelper.u(k, k.IndexOf('[')+1, k.IndexOf(']'));
				// The four time columns share the bound logic. For example, updatedtime[>=] sets
				// Fromdatetime and starttime[<] sets ToDateTime.
				if (col.Equals("updatedtime") || col.Equals("createdtime") || col.Equals("starttime") || col.Equals("endtime"))
				{
					string prefix = "";
					if (op.Equals(">") || op.Equals(">="))
					{
						prefix = "Fromdatetime";
					}
					else if (op.Equals("<") || op.Equals("<="))
					{
						prefix = "ToDateTime";
					}

					this.RequestParams.Set(prefix, v);
				} else if (col.Equals("id") && op.Equals("="))
				{

					this.RequestParams.Set("ID", v);
				} else if (col.Equals("target") && op.Equals("="))
				{
					Target = v;
				}
			}

			this.RequestParams.Set("Fields", Batch.BuildFieldList(Query.GetStatement(), Columns, where, Context.iK()));
			return where;
		}

		/// <summary>
		/// Stores the table name and connectionobject in the bag from Context.iX(). For every
		/// column that carries other:aggregatexpath, it adds the xpath and its internal column name
		/// under the '#'-suffixed request keys.
		/// </summary>
		private void SetAggregateParameters() {
			IParameterBag request =  Context.iX();
			request.Set ("query:table", Query.GetStatement ().GetTableName ());
			request.Set ("connectionobject", Connection.GetConnectionProperty("connectionobject"));
		    for (int i = 0; i < Columns.x (); i++) {
			    if (!(Strings.IsNullOrEmpty (Columns.mR (i, "other:aggregatexpath")))) {
				    this.RequestParams.Set ("RelativeAggregateXPaths#", Columns.mR (i, "other:aggregatexpath"));
				    this.RequestParams.Set ("RelativeAggregateXPathName#", Columns.mR (i, "other:internalcolumnname"));
			    }
		    }
		}
		private void SetTargetAndFormat() {
			if (!(Strings.IsNullOrEmpty (Target))) {
				this.RequestParams.Set ("Target", Target);
			}

			// The aggregate format defaults to xml; a configured AggregateFormat is lower-cased,
			// so XML and Json become xml and json.
			string af =  "xml";
			if (!(Strings.IsNullOrEmpty (Connection.GetConnectionProperty ("AggregateFormat")))) {
				af = Connection.GetConnectionProperty ("AggregateFormat").ToLower ();
			}
			this.RequestParams.Set ("AggregateFormat", af);
		}

		/// <summary>
		/// First picks the default request kind. A non-empty operationname of exactly
		/// facebookSearch gives EntityGet; anything else gives RelationSearch. It then dispatches
		/// on the RelationType input to a Prepare method that may replace ActiveRequest, set
		/// parameters or throw. Matching is exact except for conversations and
		/// conversationMessages, which ignore case.
		/// </summary>
		private void PrepareRelation(string authenticateAsPage, CountingMap<string, string> p) {
			string RelationType =  "";
			if (!(Strings.IsNullOrEmpty (Context.GetInput ("RelationType")))) {
				RelationType = Context.GetInput ("RelationType");
			}

			if (!(Strings.IsNullOrEmpty (Context.GetInput ("operationname")) || !Context.GetInput ("operationname").Equals ("facebookSearch")))
			{
				ActiveRequest = new EntityGet();
			}
			else
			{
				ActiveRequest = new RelationSearch();
			}

			if (RelationType.Equals("adaccounts"))
			{
				PrepareAdAccounts(p);
			}
			else if (RelationType.Equals("authorized_adaccounts"))
			{
				PrepareAuthorizedAdAccounts(p);
			}
			else if (RelationType.Equals("adcreatives"))
			{
				PrepareAdCreatives(p);
			}
			else if (RelationType.Equals("adreportruns"))
			{
				PrepareAdReportRuns(p);
			}
			else if (RelationType.Equals("adreportschedules"))
			{
				PrepareAdReportSchedules(p);
			}
			else if (RelationType.Equals("ads"))
			{
				PrepareAds(p);
			}
			else if (RelationType.Equals("adsets"))
			{
				PrepareAdSets(p);
			}
			else if (RelationType.Equals("adlabels"))
			{
				PrepareAdLabels(p);
			}
			else if (RelationType.Equals("campaigns"))
			{
				PrepareCampaigns(p);
			}
			else if (RelationType.Equals("comments"))
			{
				PrepareComments(p);
			}
			else if (!(!Strings.EqualsIgnoreCase(RelationType, "conversations")))
			{
				PrepareConversations(p);
			}
			else if (!(!Strings.EqualsIgnoreCase(RelationType, "conversationMessages")))
			{
				PrepareConversationMessages(p);
			}
			else if (RelationType.Equals("events"))
			{
				PrepareEvents(p);
			}
			else if (RelationType.Equals("groups"))
			{
				PrepareGroups(p);
			}
			else if (RelationType.Equals("feed"))
			{
				PrepareFeed(p);
			}
			else if (RelationType.Equals("inbox"))
			{
				PrepareInbox(p);
			}
			else if (RelationType.Equals("insights"))
			{
				// insights on a table whose name starts with adinsights uses the ad-insights
				// preparation; every other table uses the page-insights one.
				if (Query.GetStatement().GetTableName().ToLower().StartsWith("adinsights"))
				{
					PrepareAdInsights(p);
				}
				else 
				{
					PrepareInsights(p);
				}
			}
			else if (RelationType.Equals("leads"))
			{
				PrepareLeads(p);
			}
			else if (RelationType.Equals("likes"))
			{
				PrepareLikes(p);
			}
			else if (RelationType.Equals("messages"))
			{
				PrepareMessages(p);
			}
			else if (RelationType.Equals("newsfeed"))
			{
				PrepareNewsFeed(authenticateAsPage, p);
			}
			else if (RelationType.Equals("outbox"))
			{
				PrepareOutbox(p);
			}
			else if (RelationType.Equals("pages"))
			{
				PreparePages(p);
			}
			else if (RelationType.Equals("photos"))
			{
				PreparePhotos(p);
			}
			else if (RelationType.Equals("places"))
			{
				PreparePlaces(p);
			}
			else if (RelationType.Equals("posts"))
			{
				PreparePosts(p);
			}
			else if (RelationType.Equals("stats"))
			{
				PrepareStats(p);
			}
			else if (RelationType.Equals("ratings"))
			{
				PrepareRatings(p);
			}
			else if (RelationType.Equals("users"))
			{
				PrepareUsers(p);
			}
			else if (!(!(ActiveRequest is RelationSearch) || !p.ContainsKey ("id[=]") || p.ContainsKey ("target[=]")))
			{
				ActiveRequest = new EntityGet();
			}

		}

		/// <summary>
		/// Sets Limit to p only when no limit is present yet and p is within the cap for relation
		/// c: comments 1000, adcreatives 500, posts 100, anything else 50. For example, c=comments
		/// with p=1500 fails the comments cap and then the general cap of 50, so no Limit is set.
		/// c=feed with p=30 sets Limit to 30.
		/// </summary>
		private void SetLimit(string c, int p) {
			if (Strings.IsNullOrEmpty (this.RequestParams.GetValue ("limit"))) {
				if (!(!c.Equals ("comments") || p > 1000)) {
					this.RequestParams.Set ("Limit", p.ToString ());
				} else if (!(!c.Equals ("adcreatives") || p > 500)) {
					this.RequestParams.Set ("Limit", p.ToString ());
				} else if (!(!c.Equals ("posts") || p > 100)) {
					this.RequestParams.Set ("Limit", p.ToString ());
				} else if (!(p > 50)) {
					this.RequestParams.Set ("Limit", p.ToString ());
				}
			}
		}

		/// <summary>
		/// An id filter switches to a single-entity get. A target that is set and is not "me" reads
		/// owned_ad_accounts instead.
		/// </summary>
		private void PrepareAdAccounts(CountingMap<string, string> where) {
			if (where.ContainsKey("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			if (!(Strings.IsNullOrEmpty(this.RequestParams.GetValue("target")) || this.RequestParams.GetValue("target").Equals("me")))
			{
				this.RequestParams.Set("relationtype", "owned_ad_accounts");
			}
		}

		/// <summary>
		/// Requires either a Target or the oauthclientid connection property; it throws only when
		/// both are empty. Without a Target, the client id is appended to targets, so Execute runs
		/// once for it.
		/// </summary>
		private void PrepareAuthorizedAdAccounts(CountingMap<string, string> where) {

			if (!(!Strings.IsNullOrEmpty(Target) || !Strings.IsNullOrEmpty(Connection.GetConnectionProperty("oauthclientid"))))
			{
				throw MessageLocalizer.CreateException("OperationException", "A target must be specified to perform this operation.", new object[] { "authorizedadaccounts" });
			}

			if (Strings.IsNullOrEmpty(Target))
			{
				targets.Add(Connection.GetConnectionProperty("oauthclientid"));
			}

			if (!(Strings.IsNullOrEmpty(Context.GetInput("business"))))
			{
				this.RequestParams.Set("business", Context.GetInput("business"));
			}
		}

		/// <summary>
		/// The default of 200 stays under the 500 cap for adcreatives, so it is applied unless a
		/// limit already exists.
		/// </summary>
		private void PrepareAdCreatives(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"acreatives"});
			}
			SetLimit ("adcreatives", 200);
		}

		private void PrepareAdSets(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"adsets"});
			}

		}

		/// <summary>
		/// Report runs need an id, a scheduledreportid filter or a Target, in that order of
		/// precedence. A scheduledreportid filter becomes the Target and is also written to the
		/// target parameter.
		/// </summary>
		private void PrepareAdReportRuns(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (where.ContainsKey ("scheduledreportid[=]"))
			{
				Target = where.H ("scheduledreportid[=]");
				this.RequestParams.Set ("target", Target);

			}
			else if (!(Strings.IsNullOrEmpty (Target)))
			{
				this.RequestParams.Set ("target", Target);
			}
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "You must specify a ScheduledReportId to retrieve scheduled report runs.", new object[] {});
			}
		}

		/// <summary>
		/// Schedules need either an id filter or a Target; the Target is copied into the target
		/// parameter.
		/// </summary>
		private void PrepareAdReportSchedules(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (!(Strings.IsNullOrEmpty (Target)))
			{
				this.RequestParams.Set ("target", Target);
			} 
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "You must specify an AdAccountId to retrieve scheduled reports.", new object[] {});
			}
		}

		/// <summary>
		/// After the id/target check, any updatedtime filter with &gt; or &gt;= becomes
		/// UpdatedSince. Each matching key overwrites the last, so when several appear the value is
		/// the last one the cursor returns.
		/// </summary>
		private void PrepareAds(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"ads"});
			}

			KeyCursor keys =  where.M();
			while (keys.wD ())
			{
				string k =  (string) keys.wf ();
				string v =  where.H (k);
				string col =  StringHelper.u (k, 0, k.IndexOf ('['));
				string op =  StringHelper.u (k, k.IndexOf ('[') + 1, k.IndexOf (']'));

				if (col.Equals ("updatedtime") && (op.Equals (">") || op.Equals (">=")))
				{
					this.RequestParams.Set ("UpdatedSince", v);
				}

			}
		}

		/// <summary>
		/// Follows the same id/target rule and the same UpdatedSince mapping as ads.
		/// </summary>
		private void PrepareAdLabels(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"adlabels"});
			}

			KeyCursor keys =  where.M();
			while (keys.wD ())
			{
				string k =  (string) keys.wf ();
				string v =  where.H (k);
				string col =  StringHelper.u (k, 0, k.IndexOf ('['));
				string op =  StringHelper.u (k, k.IndexOf ('[') + 1, k.IndexOf (']'));

				if (col.Equals ("updatedtime") && (op.Equals (">") || op.Equals (">=")))
				{
					this.RequestParams.Set ("UpdatedSince", v);
				}
			}
		}

		/// <summary>
		/// Ad insights require a Target; without one it throws. It collects the breakdown and
		/// action_breakdown columns, validates their combination and stores the insight options. It
		/// then sets the time range or date preset, builds the sort/filter URL parameters and an
		/// effective-status IN filter, and copies the level, increment and attribution options from
		/// the filters.
		/// </summary>
		private void PrepareAdInsights(CountingMap<string, string> where) {
			if (!(Strings.IsNullOrEmpty (Target))) 
			{
				ActiveRequest = new InsightsSearch ();
				CountingMap<string, ItemList<string>> possibleValues =  Batch.GetBreakdownMap (Query.GetStatement (), Columns);
				ItemList<string> breakdowns =  possibleValues.H ("breakdowns");
				ItemList<string> actionBreakdowns =  possibleValues.H ("action_breakdowns");
				string breakdownValues =  "";
				string actionBreakdownValues =  "";
				ItemList<string> activeBreakdownColumns =  new ItemList<string>();
				if (!(breakdowns == null))
				{
					for (int j = 0; j < breakdowns.H (); j++)
					{
						string b = breakdowns.RK (j);
						activeBreakdownColumns.Add (b);
						// Values are joined with commas and no spaces, so age then gender gives
						// "age,gender".
						breakdownValues += breakdownValues.Length > 0 ? string.Concat (",", b) : b;
					}
				}

				if (!(actionBreakdowns == null))
				{
					for (int j = 0; j < actionBreakdowns.H (); j++)
					{
						string a = actionBreakdowns.RK (j);
						activeBreakdownColumns.Add (a);
						actionBreakdownValues += actionBreakdownValues.Length > 0 ? string.Concat (",", a) : a;
					}
				}

				ValidateBreakdowns (activeBreakdownColumns);
				StoreInsightsOptions (where);

				// A lower bound on datestart and an upper bound on dateend may each come from a
				// strict or inclusive operator. When both are present, the strict form is checked
				// first and wins.
				string sinceDate =  "";
				string untilDate =  "";
				if (where.ContainsKey ("datestart[>]"))
				{
					sinceDate = where.H ("datestart[>]");
				}
				else if (where.ContainsKey ("datestart[>=]"))
				{
					sinceDate = where.H ("datestart[>=]");
				}

				if (where.ContainsKey ("dateend[<]"))
				{
					untilDate = where.H ("dateend[<]");
				}
				else if (where.ContainsKey ("dateend[<=]"))
				{
					untilDate = where.H ("dateend[<=]");
				}

				// A since date takes priority over datepreset. When the until date is missing, its
				// end comes from ProviderDateTime.k(). Both ends are formatted yyyy-MM-dd inside a
				// single-quoted since/until object.
				if (!(Strings.IsNullOrEmpty (sinceDate)))
				{
					try
					{
						ProviderDateTime bd =  new ProviderDateTime ();
						ProviderDateTime sinceDateObj =  bd.l (sinceDate, false, true);
						ProviderDateTime untilDateObj =  Strings.IsNullOrEmpty (untilDate) ? ProviderDateTime.k () : bd.l (untilDate, false, true);
						string timeInterval =  "{'since':'" + sinceDateObj.id ("yyyy-MM-dd") + "', 'until':'" + untilDateObj.id ("yyyy-MM-dd") + "'}";
						this.RequestParams.Set ("TimeInterval", timeInterval);
					}
					catch (Exception e)
					{
						throw new ConnectorException (Strings.LT (e));
					}
				}
				else if (where.ContainsKey ("datepreset[=]"))
				{
					this.RequestParams.Set ("DatePreset", where.H ("datepreset[=]"));
				}

				string extraUrlParameters =  "";
				extraUrlParameters += Batch.BuildSortParameter (Query.GetStatement (), Columns);
				extraUrlParameters += Batch.BuildFilterParameter (Query.GetStatement (), Parameters, Columns);

				TextBuilder additionalFilter =  new TextBuilder();
				// An explicit adeffectivestatus filter wins over the builder's supported values.
				// Each status is upper-cased and single-quoted with commas between, so active and
				// paused give 'ACTIVE','PAUSED'.
				if (where.ContainsKey ("adeffectivestatus[=]"))
				{
					string[] statuses = Strings.Lo(where.H ("adeffectivestatus[=]"), true);
					foreach (string status in statuses)
					{
						if((additionalFilter.W() > 0))
							additionalFilter.Append(",");
						additionalFilter.Append("'" + status.ToUpper() + "'");
					}

				}
				else 
				{
					ItemList<string> impliedEffectiveStatusses =  Batch.GetSupportedFilterValues ("adeffectivestatus");
					if (!(impliedEffectiveStatusses == null || impliedEffectiveStatusses.H () <= 0))
					{
						for (int j = 0; j < impliedEffectiveStatusses.H (); j++)
						{
							string status = impliedEffectiveStatusses.RK (j);
							if((additionalFilter.W() > 0))
								additionalFilter.Append(",");
							additionalFilter.Append("'" + status.ToUpper() + "'");
						}
					}
				}

				// The Filter parameter is only set when at least one status was gathered;
				// otherwise no status filter is sent.
				if(additionalFilter.W() > 0)
				{
					string fil  = "[{'field':'ad.effective_status','operator':'IN','value':[" + additionalFilter.ToString () + "]}]";
					this.RequestParams.Set("Filter", fil);
				}
				
				// Both breakdown parameters are always set, and are empty strings when no such
				// columns were selected.
				this.RequestParams.Set ("ActionBreakdowns", actionBreakdownValues);
				this.RequestParams.Set ("Breakdowns", breakdownValues);
				this.RequestParams.Set ("ExtraUrlParameters", extraUrlParameters);
				if (where.ContainsKey ("timeincrement[=]"))
				{
					this.RequestParams.Set ("TimeIncrement", where.H ("timeincrement[=]"));
				}
				if (where.ContainsKey ("level[=]"))
				{
					this.RequestParams.Set ("Level", where.H ("level[=]"));
				}
				if (where.ContainsKey ("actionattributionwindows[=]"))
				{
					this.RequestParams.Set ("ActionAttributionWindows", where.H ("actionattributionwindows[=]"));

				}

			}
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "A target must be specified to perform this operation.", new object[] {"reportstats"});
			}

		}

		/// <summary>
		/// Accepts an empty selection. Otherwise it requires some entry of
		/// ApiConstants.BreakdownFieldCombinations whose elements match the selection exactly: the
		/// same count, with every element present. For example, a selection of age and gender
		/// passes only if some combination yields exactly those two elements; a combination of age,
		/// gender and country does not, because the counts differ.
		/// </summary>
		private void ValidateBreakdowns(ItemList<string> activeColumns) {
			bool isValid =  false;

			if (activeColumns.H () == 0)
			{
				isValid = true;
			} else
			{
				foreach (string breakdownSet in  ApiConstants.BreakdownFieldCombinations)
				{
					string[] elements = Strings.Lo(breakdownSet, true);
					if (activeColumns.H () == elements.Length)
					{
						isValid = true;
						foreach (string element in  elements)
						{
							if (!(activeColumns.Contains (element)))
							{
								isValid = false;
								break;
							}

						}

						if (isValid)
						{
							break;
						}
					}
				}
			}

			if (!(isValid) )
			{
				throw MessageLocalizer.CreateException ("OperationException", "Only certain breakdown columns may be selected togther. To see a list of the breakdowns that may be selected at the same time, see: https://developers.facebook.com/docs/marketing-api/insights/breakdowns/", new object[] {});
			}
		}

		/// <summary>
		/// Copies the insight-related filter values into Options through Options.k under the keys
		/// written here. Some keys are lower-case and some mixed-case, and readers of Options must
		/// use the same spelling.
		/// </summary>
		private void StoreInsightsOptions(CountingMap<string, string> where) {
			if (where.ContainsKey("datepreset[=]"))
			{
				Options.k("datepreset", where.H ("datepreset[=]"));
			}
			if (where.ContainsKey ("timeincrement[=]"))
			{
				Options.k ("timeincrement", where.H ("timeincrement[=]"));
			}
			if (where.ContainsKey ("level[=]"))
			{
				Options.k ("level", where.H ("level[=]"));
			}
			if (where.ContainsKey ("actionattributionwindows[=]"))
			{
				Options.k ("ActionAttributionWindows", where.H ("actionattributionwindows[=]"));
			}
			if (where.ContainsKey ("actioncollection[=]"))
			{
				Options.k ("ActionCollection", where.H ("actioncollection[=]"));
			}
			if (where.ContainsKey ("useasync[=]"))
			{
				Options.k ("UseAsync", where.H ("useasync[=]"));
			}
		}

		private void PrepareCampaigns(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"campaigns"});
			}

		}

		private void PrepareComments(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"comments"});
			}
			SetLimit ("comments", 1000);
		}

		/// <summary>
		/// Unlike most relations, a target filter is checked before id, so when both are present
		/// the relation search is used.
		/// </summary>
		private void PrepareConversations(CountingMap<string, string> where) {
			if (where.ContainsKey ("target[=]"))
			{
				ActiveRequest = new RelationSearch();
			}
			else if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"conversations"});
			}

		}

		private void PrepareConversationMessages(CountingMap<string, string> where) {
			if (where.ContainsKey ("target[=]"))
			{
				ActiveRequest = new RelationSearch();
			}
			else if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"conversation messages"});
			}
		}

		/// <summary>
		/// An id gives a single get. Without a Target, the request defaults to "me" when
		/// AccessTokenHelper.b(Connection) is non-empty, and otherwise throws.
		/// </summary>
		private void PrepareEvents(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
				return;
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				if (!(Strings.IsNullOrEmpty (AccessTokenHelper.b (Connection))))
				{
					this.RequestParams.Set ("Target", "me");
					return;
				}
				else
				{
					throw MessageLocalizer.CreateException ("OperationException", "Either an Id, or Target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[] {"events"});
				}
			}
			
		}
		private void PrepareGroups(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
				return;
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				if (!(Strings.IsNullOrEmpty (AccessTokenHelper.b (Connection))))
				{
					this.RequestParams.Set ("Target", "me");
					return;
				}
				else
				{
					throw MessageLocalizer.CreateException ("OperationException", "Either an Id, or Target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[] {"groups"});
				}
			}
			
		}
		/// <summary>
		/// Feed has no id branch; it only needs a Target or falls back to "me" under the same
		/// AccessTokenHelper.b check.
		/// </summary>
		private void PrepareFeed(CountingMap<string, string> where) {
			if (Strings.IsNullOrEmpty (Target))
			{
				if (!(Strings.IsNullOrEmpty (AccessTokenHelper.b (Connection))))
				{
					this.RequestParams.Set ("Target", "me");
					return;
				}
				else
				{
					throw MessageLocalizer.CreateException ("OperationException", "Either a target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[] {});
				}
			}
			
		}

		private void PrepareInbox(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
		}

		/// <summary>
		/// An id filter here switches to InsightsConnector rather than EntityGet.
		/// </summary>
		private void PrepareInsights(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new InsightsConnector();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"insights"});
			}
		}

		/// <summary>
		/// After the id/target check, it rebuilds the filters. A createdtime lower bound appends
		/// &amp;start_time and an upper bound appends &amp;end_time, each value converted through
		/// Strings.xe(...).os(), into ExtraUrlParameters. With no createdtime filter,
		/// ExtraUrlParameters is set to an empty string.
		/// </summary>
		private void PrepareLeads(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"leads"});
			}


			string extraUrlParameters =  "";
			CountingMap<string, string> possibleValues =  Batch.BuildFilters (Query.GetStatement (), Parameters, Columns, false);
			KeyCursor keys =  possibleValues.M();
			while (keys.wD ())
			{
				string k =  (string) keys.wf ();
				string v =  possibleValues.H (k);
				string col =  StringHelper.u (k, 0, k.IndexOf ('['));
				string op =  StringHelper.u (k, k.IndexOf ('[') + 1, k.IndexOf (']'));

				if (StringHelper.C (col, "createdtime"))
				{
					if (op.Equals (">") || op.Equals (">="))
					{
						extraUrlParameters += "&start_time=" + Strings.xe (v, null).os ();
					}

					if (op.Equals ("<") || op.Equals ("<="))
					{
						extraUrlParameters += "&end_time=" + Strings.xe (v, null).os ();
					}
				}
			}

			this.RequestParams.Set ("ExtraUrlParameters", extraUrlParameters);
		}
		private void PrepareLikes(CountingMap<string, string> where) {
			if (Strings.IsNullOrEmpty (Target))
			{
				if (!(Strings.IsNullOrEmpty (AccessTokenHelper.b (Connection))))
				{
					this.RequestParams.Set ("Target", "me");
					return;
				}
				else
				{
					throw MessageLocalizer.CreateException ("OperationException", "Either a target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[] {});
				}
			}
			
		}

		private void PrepareMessages(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"messages"});
			}
		}

		/// <summary>
		/// A non-empty AuthenticateAsPage property redirects newsfeed reads to the feed relation.
		/// </summary>
		private void PrepareNewsFeed(string o, CountingMap<string, string> p) {
			if (!(Strings.IsNullOrEmpty (o)))
			{
				this.RequestParams.Set ("RelationType", "feed");

			}
		}

		private void PrepareOutbox(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
			}
		}

		/// <summary>
		/// A parentid filter without an id lists the parent's global_brand_children. An id sets ID.
		/// With neither a target[=] entry nor a Target, the relation falls back to accounts through
		/// a relation search.
		/// </summary>
		private void PreparePages(CountingMap<string, string> where) {
			if (!(!where.ContainsKey ("parentid[=]") || where.ContainsKey ("id[=]")))
			{
				this.RequestParams.Set ("Target", where.H ("parentid[=]"));
				this.RequestParams.Set ("RelationType", "global_brand_children");
				ActiveRequest = new RelationSearch();
			}
			else if (where.ContainsKey ("id[=]"))
			{
				this.RequestParams.Set ("ID", where.H ("id[=]"));
			}
			else if (!(where.Contains ("target[=]") || !Strings.IsNullOrEmpty (Target)))
			{
				this.RequestParams.Set ("RelationType", "accounts");
				ActiveRequest = new RelationSearch();
			}

		}

		/// <summary>
		/// Photos always use a relation search. With a Target it reads that target's photos;
		/// without one it reads photos/uploaded.
		/// </summary>
		private void PreparePhotos(CountingMap<string, string> where) {

			ActiveRequest = new RelationSearch();

			if (!(Strings.IsNullOrEmpty (Target)))
			{
				this.RequestParams.Set ("Target", Target);
				this.RequestParams.Set ("RelationType", "photos");
			} 
			else
			{
				this.RequestParams.Set ("RelationType", "photos/uploaded");
			}
		}

		private void PreparePlaces(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				this.RequestParams.Set ("ID", where.H ("id[=]"));
			}
		}

		private void PrepareStats(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
				return;
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				throw MessageLocalizer.CreateException ("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[] {"stats"});
			}
		}

		/// <summary>
		/// For a single post, every field equal to attachment is dropped from the field list and
		/// the rest are rejoined with ", ". Without an id or a Target, the read defaults to "me",
		/// and to published_posts when AuthenticateAsPage is set. The posts limit of 100 is then
		/// applied.
		/// </summary>
		private void PreparePosts(CountingMap<string, string> where) {
			if (where.ContainsKey ("id[=]"))
			{
				ActiveRequest = new EntityGet();
				string fs =  this.RequestParams.GetValue ("fields");
				if (fs.Contains ("attachment"))
				{
					string[] fields =  Strings.Lo(fs, true);
					TextBuilder sb =  new TextBuilder();
					foreach (string f in  fields)
					{
						if (f.Equals ("attachment"))
						{
							continue;
						}
						else
						{
							sb.Append (sb.W () > 0 ? ", " : "").Append (f);
						}
					}

					this.RequestParams.Set ("fields", sb.ToString ());
				}
			}
			else if (Strings.IsNullOrEmpty (Target))
			{
				if (!(Strings.IsNullOrEmpty (AccessTokenHelper.b (Connection))))
				{
					this.RequestParams.Set ("Target", "me");
					if (!(Strings.IsNullOrEmpty (Connection.GetConnectionProperty ("AuthenticateAsPage"))))
					{
						this.RequestParams.Set ("RelationType", "published_posts");
					}
				}
				else
				{
					throw MessageLocalizer.CreateException ("OperationException", "Either an Id, or Target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[] {"users"});
				}

			}
			SetLimit ("posts", 100);
		}

		private void PrepareRatings(CountingMap<string, string> where) {
			if (where.ContainsKey ("target[=]"))
			{
				ActiveRequest = new RelationSearch();
			}
			else
			{
				throw MessageLocalizer.CreateException ("OperationException", "A target must be specified to perform this operation.", new object[] {"ratings"});
			}
		}

		/// <summary>
		/// Without an id filter, users resolves to "me".
		/// </summary>
		private void PrepareUsers(CountingMap<string, string> where) {
			if (!where.ContainsKey ("id[=]"))
			{
				this.RequestParams.Set ("ID", "me");
			}
		}

		/// <summary>
		/// Called back for each returned row because this object is passed as the sink. The row
		/// must implement IResultRowSource, or the cast throws InvalidCastException. The entry from
		/// F() is appended to Rows.
		/// </summary>
		public void CollectResult(IParameterBag row) {
			IResultRow entry = ((IResultRowSource)row).F();
			this.Rows.Add(entry);
		}

		/// <summary>
		/// Null until it is restored from a rows@next token or read from the batch's supported
		/// targets. Execute and PrepareAuthorizedAdAccounts read it, and the latter may add to it.
		/// </summary>
		private ItemList<string> targets = null;
		/// <summary>
		/// Page token parsed from a NextPage= prefix in rows@next and passed to ExecuteForTargets;
		/// null when no such prefix was present.
		/// </summary>
		private string nextPage = null;
	}
}

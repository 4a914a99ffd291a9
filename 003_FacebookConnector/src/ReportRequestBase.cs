/*
 * Shared base for the connector's request handlers. Begin/Configure must run first, because they
 * load Context, Connection, Query and RequestParams, which every other method reads; LoadColumns
 * must precede TryPrepareFields and ProcessRows, which walk Columns. Each request goes through
 * RunRequest, which empties Rows before dispatching through the context, so Rows only holds the
 * latest response. ExecuteForTargets runs one target at a time, choosing async, throttled or plain
 * execution by table name, and ProcessRows maps the collected rows onto the query's columns and
 * writes them out together with paging and resume outputs.
 */
using System;
using EvdeFen.Sql;

namespace FacebookConnector
{
    internal abstract class ReportRequestBase
    {
		/// <summary>
		/// Inputs that CopyParameters carries from the context into both the request and resume
		/// bags when they are non-empty.
		/// </summary>
		protected internal static string[] TargetParameterNames = { "Target", "Period", "FromDateTime", "ToDateTime", "offset", "Mailbox", "Distance", "TaggedUser", "LocationUser" };

		protected internal ObjectList Rows = new ObjectList();

		protected internal SqlParser Query = null;
		protected internal QueryParameterCollection Parameters = null;
		protected internal IRequestContext Context = null;
		protected internal FacebookFilterBuilder Batch;
        protected internal IParameterBag RequestParams = null;
        protected internal ConnectionSession Connection = null;
        /// <summary>
        /// Entries here (target, searchterms, the current target key) are echoed as outputs on
        /// every emitted row.
        /// </summary>
        protected internal CountingMap<string, string> Options = new CountingMap<string, string>();
        protected internal IParameterBag ResumeParams = null;
        protected internal IRequestHandler ActiveRequest = null;
        protected internal ColumnMetadata Columns;
		protected internal string Target = "";
        protected internal string SearchTerms = "";
        /// <summary>
        /// 0 means no limit; ReadRowLimit sets it only when the filter is fully pushed and the
        /// query has a positive LIMIT.
        /// </summary>
        protected internal int RowLimit = 0;
        /// <summary>
        /// Static, so usage is tracked across all instances, keyed by access token plus usage
        /// header name.
        /// </summary>
        private static CountingMap<string, ReportRequestBase.ThrottleState> throttleStates = new CountingMap<string, ReportRequestBase.ThrottleState>();
        private double throttleMaxPercent = 95d;
        private int maxRetries = 5;
        private int retryWaitTime = 0;
        private int throttleSeconds = 10;

        internal sealed class ThrottleState
        {
            public ProviderDateTime Started = null;
            public double PercentUsed = 0;
        }

        protected internal void Begin(IRequestContext context)
		{
			Configure(context, true);
		}

		/// <summary>
		/// The option argument is not read. The three connection items are cast directly, so the
		/// context must supply objects of these types.
		/// </summary>
		protected internal void Configure(IRequestContext context, bool option)
		{
			Context = context;
			Batch = new FacebookFilterBuilder();

			Connection = (ConnectionSession)context.GetItem("connection");
			Query = (SqlParser)context.GetItem("query");
			Parameters = (QueryParameterCollection)context.GetItem("parameters");
			RequestParams = context.iX();

			// Each connection setting is looked up with the field's current value (10, 95, 5 and 0
			// initially) passed as the fallback.
			throttleSeconds = Connection.S("ThrottleSeconds", throttleSeconds);

			throttleMaxPercent = Strings.c(Connection.GetConnectionProperty("ThrottleMaxPercent"), throttleMaxPercent, Strings.aqc);

			Strings.I(RequestParams, ApiConstants.ErrorMessagePaths, ApiConstants.ErrorCodePaths, ApiConstants.ErrorCodeRetryPaths, ApiConstants.ThrottleErrorCodes, "EQUALS", null, null, "json");

			AccessTokenHelper.F(context, RequestParams);
			Strings.DZ(context.iK(), RequestParams, false);

			SearchTerms = AccessTokenHelper.P(context, Connection);
			Target = AccessTokenHelper.G(context, Connection);

			Batch.SetEnhancedSqlSupport(Strings.xj(RequestParams.GetValue("SupportEnhancedSQL"), true));
			maxRetries = Connection.S("MaximumRequestRetries", maxRetries);
			retryWaitTime = Connection.S("RetryWaitTime", retryWaitTime);
		}

		public static String EnsureTrailingSlash(String url)
		{
			if (!Strings.IsNullOrEmpty(url))
			{
				int slashCount = 0;
				char[] chars = url.ToCharArray();
				for (int index = 0; index < chars.Length; index++)
				{
					char ch = chars[index];
					if (ch == '/')
					{
						slashCount++;
					}

				}
				if (slashCount == 2 && !url.EndsWith("/"))
				{
					url += "/";
				}

			}
			return url;
		}

		/// <summary>
		/// Delays a request while the last reported usage for the same token and header is at or
		/// above throttleMaxPercent, then records the new usage from the response.
		/// </summary>
		protected internal void ThrottleRequest(IRequestHandler handler, IParameterBag parameters, IResponseSink sink, String header)
		{
			AccessTokenHelper.W(Context, Connection, parameters);
			ThrottleState state = null;
			String key = Connection.GetConnectionProperty("oauthaccesstoken") + "_" + header;
			if (throttleStates.Contains(key))
			{
				state = throttleStates.H(key);
				if (state.PercentUsed >= throttleMaxPercent)
				{
					// Polls once a second until throttleSeconds have elapsed since the previous
					// request with this key started.
					while ((ProviderDateTime.k().os() - state.Started.os() < throttleSeconds))
					{
						System.Threading.Thread.Sleep(1000);
					}
				}

			}
			else
			{
				state = new ThrottleState();
				throttleStates.k(key, state);
			}
			// Started is stamped before the request runs, so the wait window is measured from the
			// start of the last call.
			state.Started = ProviderDateTime.k();

			RunRequest(handler, parameters, sink);
			if (Rows.d() > 0)
			{
				IResultRow row = (IResultRow)Rows.O(0);
				String usage = row.k(header);
				if (!Strings.IsNullOrEmpty(usage))
				{
					// The usage value is scaled by 100: if it converts to 0.96, PercentUsed
					// becomes 96, which is at or above the default 95, so the next call with this
					// key waits.
					state.PercentUsed = Strings.c(usage, 0d, Strings.aqc) * 100d;
				}

			}

		}

		/// <summary>
		/// Rows is recreated or cleared first, so results from an earlier request never mix with
		/// this one's.
		/// </summary>
		protected internal void RunRequest(IRequestHandler handler, IParameterBag parameters, IResponseSink sink)
		{
			if (Rows == null)
			{
				Rows = new ObjectList();
			}
			else
			{
				Rows.Clear();
			}

			AccessTokenHelper.W(Context, Connection, parameters);
			// Without a context nothing is sent and Rows stays empty.
			if (Context != null)
			{
				((CommandRunner)Context).Z(handler, parameters, sink, Context.iX());
			}
		}


		protected internal void ReadRowLimit()
		{
			if (Batch.IsFullyPushed())
			{
				if (Query.GetSelect().GetLimit() > 0)
				{
					RowLimit = Query.GetSelect().GetLimit();
				}

			}

		}

		public void LoadColumns()
		{
			SqlStatement statement = Query.GetStatement();
			SqlTable table = statement.GetTable();
			EvdeFen.Sql.ColumnInfo[] columnInfos = DataTypeConverter.d(Connection, table.GetCatalog(), table.GetSchema(), table.GetName());
			Columns = new ColumnMetadata(columnInfos);
		}

		/// <summary>
		/// Writes a FieldType#, FieldName#, Fieldvalue# triple into RequestParams for each writable
		/// column that has a value. It returns false only when a linked video is handed to a
		/// separate upload, and true otherwise.
		/// </summary>
		protected internal bool TryPrepareFields()
		{
			bool mediaAttached = false;
			for (int index = 0; index < Columns.x(); index++)
			{
				if (Columns.pf(index))
				{
					continue;
				}

				// Identifier columns are matched case-insensitively and never sent as fields.
				if ((Columns.u(index).ToLower().Equals("target")) || (Columns.u(index).ToLower().Equals("accountid")) || (Columns.u(index).ToLower().Equals("id")))
				{
					continue;
				}

				String columnName = Columns.u(index);
				String fieldName = Columns.mR(index, "other:internalcolumnname");
				String fieldValue = RequestParams.GetValue(columnName);
				if (RequestParams.GetValue(columnName) != null)
				{
					RequestParams.Set("FieldType#", ColumnDefinitionFactory.N(Columns.z(index)));
					if (Strings.EqualsIgnoreCase(Columns.j(0), "Posts"))
					{
						if ((Strings.EqualsIgnoreCase(columnName, "Link") && Query.GetStatementType() == StatementType.INSERT && Strings.xj(Connection.GetConnectionProperty("UploadLinkedMedia"), false)) && !mediaAttached)
						{
							String mediaId = UploadMedia(RequestParams.GetValue(columnName));
							if (!Strings.IsNullOrEmpty(mediaId))
							{
								if (Strings.EqualsIgnoreCase(mediaId, "video"))
								{
									// A video goes through its own upload, so field preparation
									// stops here and the caller sees false.
									return false;
								}

								if (!Strings.EqualsIgnoreCase("notlocalmedia", mediaId))
								{
									fieldName = "attached_media";
									// A media id of 123 becomes [{"media_fbid":"123"}]; if no
									// Target is set, "me" is used.
									fieldValue = "[{\"media_fbid\":\"" + mediaId + "\"}]";
									mediaAttached = true;
									if (Strings.IsNullOrEmpty(RequestParams.GetValue("Target")))
									{
										RequestParams.Set("Target", "me");
									}

								}

							}

						}
						else if (Strings.EqualsIgnoreCase(columnName, "ObjectId") && !mediaAttached)
						{
							// An ObjectId value is wrapped into attached_media in the same way,
							// without uploading anything.
							fieldName = "attached_media";
							fieldValue = "[{\"media_fbid\":\"" + fieldValue + "\"}]";
							mediaAttached = true;
						}

					}

					RequestParams.Set("FieldName#", fieldName);
					RequestParams.Set("Fieldvalue#", fieldValue);
				}

			}

			return true;
		}

		/// <summary>
		/// Returns "notlocalmedia" for sources that are not local media, "video" after starting a
		/// video upload, or the uploaded photo's Id ("" if the upload returned no results).
		/// </summary>
		private String UploadMedia(String source)
		{
			String mediaKind = FacebookMediaUploader.GetMediaKind(source);
			if (Strings.EqualsIgnoreCase("notlocalmedia", mediaKind))
			{
				return "notlocalmedia";
			}

			IParameterBag uploadParams = Context.iX();
			Strings.DZ(RequestParams, uploadParams, false);
			uploadParams.Set("Source", source);
			uploadParams.Set("MediaType", mediaKind);
			if (Strings.EqualsIgnoreCase(mediaKind, "videos"))
			{
				uploadParams.Set("Title", Context.GetInput("message"));
				uploadParams.Set("Description", Context.GetInput("description"));
				uploadParams.Set("Caption", Context.GetInput("caption"));
				uploadParams.Set("Target", Context.GetInput("target"));
				Context.eD(new FacebookMediaUploader(), uploadParams);
				return "video";
			}

			// Photos are uploaded unpublished, so only their id is attached to the post.
			uploadParams.Set("published", "False");
			IParameterBag[] results = Context.RunOperation(new FacebookMediaUploader(), uploadParams);
			String id = "";
			if (results.Length > 0)
			{
				id = results[0].GetValue("Id");
			}

			return id;
		}

		protected internal virtual void Run(bool reportAffectedRows)
		{
			ProcessRows(null, null, reportAffectedRows);
		}

		/// <summary>
		/// Emits each row in Rows as an output row mapped onto the query's columns, tracking paging
		/// and the row limit.
		/// </summary>
		protected internal virtual void ProcessRows(CountingMap<string, string> filterOptions, FacebookFilterBuilder filterBuilder, bool reportAffectedRows)
		{
			int rowCount = 0;
			// On resume, rowCount restarts from the count that this method itself wrote after "|"
			// in rows@next, for example 50 from "token|50".
			if ((!Strings.IsNullOrEmpty(Context.GetInput("rows@next"))) && Context.GetInput("rows@next").IndexOf("|") > 0)
			{
				rowCount = Int32.Parse(Strings.Lp(Context.GetInput("rows@next"), "|")[1]);
			}

			ProviderDateTime dateParser = new ProviderDateTime();
			// Context inputs take precedence over RequestParams for the date range.
			String fromText = Context.GetInput("fromdatetime") == null ? RequestParams.GetValue("fromdatetime") : Context.GetInput("fromdatetime");
			String toText = Context.GetInput("todatetime") == null ? RequestParams.GetValue("todatetime") : Context.GetInput("todatetime");
			ProviderDateTime fromDate = null, toDate = null;
			if (!Strings.IsNullOrEmpty(Target))
			{
				Options.k("target", Target);
			}

			if (!Strings.IsNullOrEmpty(SearchTerms))
			{
				Options.k("searchterms", SearchTerms);
			}

			if (!Strings.IsNullOrEmpty(fromText))
			{
				fromDate = dateParser.l(fromText, false, true);
			}

			if (!Strings.IsNullOrEmpty(toText))
			{
				toDate = dateParser.l(toText, false, true);
			}

			String[] resumeKeys = { "" };
			if (ResumeParams != null)
			{
				resumeKeys = ResumeParams.iZ();
			}

			// The affected-row count is emitted as its own output before any data rows.
			if (reportAffectedRows)
			{
				Context.SetOutput("@affectedrows", "" + Rows.d());
				Context.iU();
			}

			for (int rowIndex = 0; rowIndex < Rows.d(); rowIndex++)
			{
				IResultRow row = (IResultRow)Rows.O(rowIndex);
				// Each action type/value pair (1-based) is added as an extra field on the row,
				// named from the action type.
				int actionCount = row.b("actions_action_type");
				for (int actionIndex = 0; actionIndex < actionCount; actionIndex++)
				{
					String actionType = row.P("actions_action_type", actionIndex + 1);
					String actionValue = row.P("actions_value", actionIndex + 1);
					row.hm(Strings.wC(actionType), actionValue);
				}

				for (int columnIndex = 0; columnIndex < Columns.x(); columnIndex++)
				{
					String internalName = Columns.mR(columnIndex, "other:internalcolumnname");
					if (!Strings.IsNullOrEmpty(internalName))
					{
						// For an internal name such as "abcol.age_value", prefix is "ab",
						// filterName is "age" and suffix is "_value".
						if ((internalName.IndexOf("col.") > -1))
						{
							String suffix = "";
							String prefix = (internalName.IndexOf("col.") == 0) ? "" : StringHelper.u(internalName, 0, internalName.IndexOf("col."));
							String filterName = StringHelper.V(internalName, internalName.IndexOf("col.") + 4);
							if (filterName.IndexOf('_') > -1)
							{
								suffix = StringHelper.V(filterName, filterName.IndexOf('_'));
								filterName = StringHelper.u(filterName, 0, filterName.IndexOf('_'));
							}

							// Tries each supported filter value as prefix + key + suffix and uses
							// the first candidate that has data in the row, also recording the
							// matched value under the filter name.
							if (filterBuilder != null && filterBuilder.GetSupportedFilterValues(filterName).H() > 0)
							{
								ItemList<string> values = filterBuilder.GetSupportedFilterValues(filterName);
								foreach (string value in values)
								{
									string candidate = prefix + ToColumnKey(value) + suffix;
									if (!Strings.IsNullOrEmpty(row.k(candidate)))
									{
										internalName = candidate;
										row.hm(filterName, value);
										break;
									}

								}

							}
							else
							{
								// Without supported values, the option (or its default) chooses
								// the source field.
								if (filterOptions != null)
								{
									internalName = prefix + ToColumnKey(GetOptionValue(filterName, filterOptions, RequestParams)) + suffix;
								}

							}

						}

						String cellValue = row.k(internalName);
						// For type codes 6 and 5, the value is rebuilt from a ProviderDateTime
						// only when the Strings.vG check passes; for type code 17 it is always
						// rebuilt.
						if ((Columns.z(columnIndex) == 6 || Columns.z(columnIndex) == 5) && (!Strings.IsNullOrEmpty(cellValue)) && Strings.vG(cellValue))
						{
							ProviderDateTime timestamp = ProviderDateTime.H(Strings.xY(cellValue, 0), true);
							cellValue = timestamp.V() + " " + timestamp.H();
						}
						else if ((Columns.z(columnIndex) == 17))
						{
							ProviderDateTime timestamp = ProviderDateTime.H(Strings.xY(cellValue, 0), true);
							cellValue = timestamp.id("");
						}

						row.hm(Columns.u(columnIndex), cellValue);
					}

				}

				if (ResumeParams != null)
				{
					for (int keyIndex = 0; keyIndex < resumeKeys.Length; keyIndex++)
					{
						Context.SetOutput(resumeKeys[keyIndex], ResumeParams.GetValue(resumeKeys[keyIndex]));
					}

				}

				IResultRow outputRow = ((IResultRowSource)Context.iL()).F();
				outputRow.H(row.S());
				rowCount++;
				if (!Strings.IsNullOrEmpty(outputRow.P("Nextpage", 1)))
				{
					bool hasMore = true;
					// rows@next is written only if more rows are allowed: with RowLimit 100 and
					// rowCount 100 it is skipped, and with RowLimit 0 it is always written.
					if (!(RowLimit <= 0 || RowLimit - rowCount > 0))
					{
						hasMore = false;
					}

					if (hasMore)
					{
						Context.SetOutput("rows@next", "" + outputRow.P("Nextpage", 1) + "|" + rowCount);
					}

				}

				KeyCursor keys = Options.M();
				while (keys.wD())
				{
					string key = (string)keys.wf();
					Context.SetOutput(key, Options.H(key));
				}

				Context.iU();
				// The limit counts resumed rows too: resuming at 50 with a limit of 60 emits at
				// most 10 more rows.
				if (rowCount >= RowLimit && RowLimit > 0)
				{
					break;
				}

			}
		}

		/// <summary>
		/// Non-empty target inputs go into both bags, so a resumed call can rebuild the same
		/// request.
		/// </summary>
		public static void CopyParameters(IParameterBag requestParams, IRequestContext context, IParameterBag resumeParams)
		{
			for (int index = 0; index < TargetParameterNames.Length; index++)
			{
				String name = TargetParameterNames[index];
				if (!Strings.IsNullOrEmpty(context.GetInput(name)))
				{
					requestParams.Set(name, context.GetInput(name));
					resumeParams.Set(name, context.GetInput(name));
				}

			}

		}

        /// <summary>
        /// Runs targets in order until one returns rows, then emits that batch, encoding the
        /// remaining work in the last row's Nextpage, and returns. Targets that return no rows are
        /// dropped, and the loop moves on to the next one.
        /// </summary>
        protected internal void ExecuteForTargets(ItemList<string> targets, IResponseSink sink, bool paging, string targetKey, CountingMap<string, string> filterOptions, string url)
        {
            // Insights tables may use the async report path; all other tables run the throttled
            // request.
            bool isInsights = Query.GetSelect().GetTableName().ToLower().StartsWith("adinsights");
            while (0 < targets.H())
            {
                string target = targets.RK(0);
                Rows.Clear();
                Target = target;
                RequestParams.Set("target", target);
                // Removing URL first keeps a previous target's paging URL from carrying over.
                RequestParams.wK("URL");
                if (!Strings.IsNullOrEmpty(url))
                {
                    RequestParams.Set("URL", url);
                }

                bool hasNextPage = true;
                String nextPage = "";
                ObjectList collected = new ObjectList();

                Options.k(targetKey, target);

                if (isInsights)
                {
                    ExecuteAsync(filterOptions, sink);
                }
                else
                {
                    ExecuteThrottled(sink);
                }

                if ((Rows.d() > 0))
                {
                    foreach (object item in Rows)
                    {
                        collected.Add(item);
                    }

                    nextPage = ((IResultRow)Rows.O(Rows.d() - 1)).P("Nextpage", 1);
                    // A next page that equals the URL just requested is treated as the end, so the
                    // same page is not fetched again.
                    if ((paging) && (!Strings.IsNullOrEmpty(nextPage)) && !(url != null && url.Equals(nextPage)))
                    {
                        hasNextPage = true;
                    }
                    else
                    {
                        hasNextPage = false;
                    }

                }
                else
                {
                    hasNextPage = false;
                }

                // A target stays at the head of the list while it has more pages, so it appears in
                // TargetList and is resumed.
                if (Strings.IsNullOrEmpty(nextPage) || !paging)
                {
                    targets.RemoveAt(0);
                }

                if (collected.d() > 0)
                {
                    Rows = collected;

                    // With targets left, Nextpage becomes, for example,
                    // "NextPage=P;TargetList=a,b", or just "TargetList=a,b" when the current
                    // target is finished.
                    if (targets.H() == 0)
                    {
                        ((IResultRow)Rows.O(Rows.d() - 1)).wJ("Nextpage");
                    }
                    else
                    {
                        ((IResultRow)Rows.O(Rows.d() - 1)).hm(
                            "Nextpage",
                            (hasNextPage ? ("NextPage=" + nextPage + ";") : "") + "TargetList=" + JoinTargets(targets)
                        );
                    }

                    // Only one batch is processed per call; the Nextpage value carries the
                    // continuation.
                    ProcessRows(filterOptions, Batch, false);

                    break;
                }

            }

        }

		/// <summary>
		/// When the useasync option is on, this POSTs a report run, polls its status by id, then
		/// fetches the run's insights. The request parameters that polling clears are restored
		/// afterwards.
		/// </summary>
		protected internal void ExecuteAsync(CountingMap<string, string> filterOptions, IResponseSink sink)
		{
			bool useAsync = false;
			if (filterOptions.ContainsKey("useasync[=]"))
			{
				useAsync = Strings.xj(filterOptions.H("useasync[=]"), useAsync);
			}

			if (!useAsync)
			{
				ExecuteThrottled(sink);
			}
			else
			{
				AccessTokenHelper.W(Context, Connection, RequestParams);
				// ActiveRequest is swapped to EntityGet and then RelationSearch during polling and
				// restored at the end.
				IRequestHandler previousRequest = ActiveRequest;
				RequestParams.Set("method", "POST");
				RunRequest(ActiveRequest, RequestParams, sink);
				RequestParams.Set("method", "GET");
				IResultRow row = (IResultRow)Rows.O(0);
				String reportRunId = row.k("report_run_id");
				RequestParams.Set("relationtype", "");
				int percent = 0;
				String status = "";
				long now = ProviderDateTime.k().os();
				int timeout = Connection.S("AsyncTimeout", 300);
				long deadline = now + timeout;
				ActiveRequest = new EntityGet();
				// These values are saved and nulled so that the status GET on the report run id
				// carries no query filters.
				String fields = RequestParams.GetValue("Fields");
				String fromDateTime = RequestParams.GetValue("Fromdatetime");
				String toDateTime = RequestParams.GetValue("ToDateTime");
				String extraUrlParameters = RequestParams.GetValue("ExtraUrlParameters");
				RequestParams.Set("ID", reportRunId);
				RequestParams.Set("Fields", null);
				RequestParams.Set("Fromdatetime", null);
				RequestParams.Set("ToDateTime", null);
				RequestParams.Set("ExtraUrlParameters", null);
				while (true)
				{
					Rows.Clear();
					RunRequest(ActiveRequest, RequestParams, sink);
					row = (IResultRow)Rows.O(0);
					if (!Strings.IsNullOrEmpty(row.k("async_percent_completion")))
					{
						percent = Strings.vm(row.k("async_percent_completion"));
					}

					if (!Strings.IsNullOrEmpty(row.k("async_status")))
					{
						status = row.k("async_status");
					}

					// Completion is checked before failure, and each poll waits 5 seconds. The
					// AsyncTimeout deadline (300 by default) is checked only after a wait.
					if (percent == 100 || status.Contains("Completed"))
					{
						break;
					}

					if (status.Contains("Skipped") || status.Contains("Failed"))
					{
						throw new FilterException("AsyncFailed", "Async task failed: " + status);
					}

					try
					{
						System.Threading.Thread.Sleep(5000);
					}
					catch (Exception)
					{
					}

					now = ProviderDateTime.k().os();
					if (now >= deadline)
					{
						FilterException timeoutException = (new FilterException("Timeout", "Timed out waiting for a response from the Asynchronous service."));
						throw (timeoutException);
					}

				}

				// The results are read as the report run's insights relation; then the original
				// target and the saved parameters are put back.
				String target = RequestParams.GetValue("Target");
				RequestParams.Set("Target", reportRunId);
				RequestParams.Set("RelationType", "insights");
				ActiveRequest = new RelationSearch();
				Rows.Clear();
				RunRequest(ActiveRequest, RequestParams, sink);
				ActiveRequest = previousRequest;
				RequestParams.Set("ID", "");
				RequestParams.Set("method", "GET");
				RequestParams.Set("Target", target);
				RequestParams.Set("Fields", fields);
				RequestParams.Set("Fromdatetime", fromDateTime);
				RequestParams.Set("ToDateTime", toDateTime);
				RequestParams.Set("ExtraUrlParameters", extraUrlParameters);
			}

		}

		/// <summary>
		/// Joins the targets with commas and no leading separator, for example "a,b".
		/// </summary>
		private String JoinTargets(ItemList<string> targets)
		{
			TextBuilder builder = new TextBuilder();
			foreach (string target in targets)
			{
				builder.Append((builder.W() > 0 ? "," : "") + target);
			}

			return builder.ToString();
		}

		/// <summary>
		/// Chooses the usage header by table name. adinsights is tested first because it also
		/// starts with "ad". Other "ad" tables except adscheduled*, and campaigns, use the account
		/// usage header, and everything else runs unthrottled.
		/// </summary>
		protected internal void ExecuteThrottled(IResponseSink sink)
		{
			if (Query.GetStatement().GetTableName().ToLower().StartsWith("adinsights"))
			{
				ThrottleRequest(ActiveRequest, RequestParams, sink, "x-fb-ads-insights-throttle");
			}
			else if ((Query.GetStatement().GetTableName().ToLower().StartsWith("ad") && !Query.GetStatement().GetTableName().ToLower().StartsWith("adscheduled")) || Query.GetStatement().GetTableName().ToLower().Equals("campaigns"))
			{
				ThrottleRequest(ActiveRequest, RequestParams, sink, "x-ad-account-usage");
			}
			else
			{
				RunRequest(ActiveRequest, RequestParams, sink);
			}

		}


		// Helper methods

		public static String ToColumnKey(String name)
		{
			// Converts names to lower snake case: "PostEngagement" becomes "post_engagement" and
			// "Video10Sec" becomes "video_10_sec". Null or empty input gives "".
			if (Strings.IsNullOrEmpty(name))
			{
				return "";
			}

			String lower = name.ToLower();
			TextBuilder builder = new TextBuilder(name.Length);
			int lastUnderscore = -1;
			bool seenDigit = false;
			for (int index = 0; index < name.Length; index++)
			{
				char ch = name[index];
				// Only the first digit that appears after the first character gets an underscore
				// in front, and only when the previous character did not just receive one.
				if ((index > 0) && ((ch >= 'A' && ch <= 'Z') || (!seenDigit && (seenDigit = (ch >= '0' && ch <= '9')) && lastUnderscore < index - 1)))
				{
					builder.Append("_");
					lastUnderscore = index;
				}

				builder.Append(lower[index]);
			}

			return builder.ToString();
		}

		/// <summary>
		/// Looks up the lowercased name plus "[=]" in the options, otherwise the default for name +
		/// "default" in the bag. For example, "Breakdown" tries "breakdown[=]" and then
		/// "Breakdowndefault".
		/// </summary>
		public static String GetOptionValue(String name, CountingMap<string, string> options, IParameterBag defaults)
		{
			String value = "";
			if (options.ContainsKey(name.ToLower() + "[=]"))
			{
				value = options.H(name.ToLower() + "[=]");
			}
			else
			{
				value = defaults.GetValue(name + "default");
			}

			return value;
		}

	}
}

/*
 * Holds the Facebook operations: a general one (FacebookOperation), a connection test
 * (FacebookConnectionTester), a dynamic operation (FacebookDynamicOperation) and a shared base
 * with date and error helpers (FacebookRequestBase). FacebookOperation.Execute calls Start, then
 * builds QueryParams in a fixed order: search terms and target, date filters and Fields, a Source
 * chosen by operationname and then by the RelationType input, aggregate XPaths, and the row limit.
 * It then runs FetchRows and InitializeFromRequest with that Source, passing itself as the row
 * sink, and BuildPage. Each Configure method below reads the ID, target, search terms or access
 * token and either adjusts Source and QueryParams or throws an OperationException.
 */
using System;

namespace FacebookConnector
{
	internal class FacebookOperation : RecordPager , IOperation , IRowSink
	{
		/// <summary>
		/// The descriptor text is whatever info.ToString gives after the Fg calls with these XML
		/// lines: one required input (operationname), a wildcard input, and the outputs id and a
		/// wildcard.
		/// </summary>
		public string GetOperationInfo()
		{
			StringAppender info = new StringAppender();
			info.Fg("<mirorel:info                     desc='Performs a FacebookOps operation.'>");
			info.Fg("<input name='operationname'   desc='The name of the FacebookOps operation being performed.' required='true' />");
			info.Fg("<input name='*'               desc='Inputs may vary for various operations.' />");
			info.Fg("<output name='id'             desc='Id of the returned entity.' />");
			info.Fg("<output name='*'              desc='Entities may be returned with many values.' />");
			info.Fg("</mirorel:info>");
			string result = info.ToString();
			return result;
		}
				
		/// <summary>
		/// Start runs first because every later step reads Connection, Request, Query or
		/// QueryParams. AddDateFilters must run before ConfigureRelation, since ConfigureAdInsights
		/// reads the "Fields" entry that AddDateFilters writes.
		/// </summary>
		public void Execute(ActionContext context)
		{
			this.Start(context);
			this.AddNextPageUrl(this.QueryParams);
			// The AuthenticateAsPage value is read before any configuration and is handed on to
			// ConfigureRelation, where only the newsfeed relation uses it.
			string authenticateAsPage = this.Connection.FP("AuthenticateAsPage");
			// RequestDefaults.ShouldAuthenticateAsPage decides whether ApplyPageToken runs, and
			// that happens before ValidateInputs checks the access token.
			bool skip = !RequestDefaults.ShouldAuthenticateAsPage(this.Connection);
			if(!skip)
			{
				RequestDefaults.ApplyPageToken(this.Request, this.Connection, this.QueryParams);
			}
			// ValidateInputs can throw, so any bad input stops the operation before Source is
			// chosen or any request is made.
			this.ValidateInputs();
			this.AddSearchParameters();
			this.AddDateFilters();
			this.ConfigureRelation(authenticateAsPage);
			// The filter is taken after ConfigureRelation, so it reflects the request as it stands
			// after all the relation-specific changes.
			this.Filter = this.Request.Fd();
			// Request parameters are copied into the filter only when PseudoColumns is exactly
			// "*=*". Any other value, for example "*=x", and any value for which Df is true, skips
			// the copy.
			skip = StringHelper.Df(this.Connection.FP("PseudoColumns")) || !this.Connection.FP("PseudoColumns").Equals("*=*");
			if(!skip)
			{
				RecordPager.CopyRequestParameters(this.Filter, this.Request);
			}
			this.AddAggregateXPaths();
			// LoadRowLimit sets RowLimit, which is then passed to Fc under "Limit" as text. For
			// example, a limit of 25 gives "25".
			base.LoadRowLimit();
			this.QueryParams.Fc("Limit", this.RowLimit + "");
			try
			{
				this.FetchRows();
				// base.Source is whatever ConfigureRelation last assigned. Passing this as the
				// IRowSink argument lets rows come back through AddRow into Records.
				this.InitializeFromRequest(base.Source, this.QueryParams, this);
			}
			catch(HttpClientException e)
			{
				// An HttpClientException from fetching or initializing is wrapped in a new
				// HttpClientException. Other exception types pass through unchanged.
				throw new HttpClientException(e);
			}
			// BuildPage runs only when both FetchRows and InitializeFromRequest returned without
			// throwing.
			this.BuildPage();
		}
		
		/// <summary>
		/// Checks three preconditions in order and throws an OperationException at the first one
		/// that fails.
		/// </summary>
		private void ValidateInputs()
		{
			// targetRequired stays "" unless Df is false for the targetrequired input. With "",
			// the target check further down never fires.
			string targetRequired = "";
			bool flag = StringHelper.Df(this.Request.Bm("targetrequired"));
			if(!flag)
			{
				targetRequired = this.Request.Bm("targetrequired");
			}
			// When Df is true for the access token from RequestDefaults.GetAccessToken, the
			// operation stops here, whatever the other inputs are.
			flag = !StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
			if(!flag)
			{
				throw ErrorMessages.CreateError("OperationException", "The OAuth Access Token must be specified to perform this operation.", new object[]{});
			}
			// The target is demanded only when targetrequired is exactly "true", compared
			// case-sensitively. A value of "True" does not trigger the check.
			flag = !targetRequired.Equals("true") || !StringHelper.Df(this.TargetValue);
			if(!flag)
			{
				throw ErrorMessages.CreateError("OperationException", "A target must be specified to perform this operation.", new object[]{});
			}
		}
		
		/// <summary>
		/// Maps three pairs of query values onto the same two keys, Fromdatetime and ToDateTime.
		/// The pairs are handled in order: updated time, then created time, then event time.
		/// </summary>
		private void AddDateFilters()
		{
			try
			{
				// Each value is looked up twice: once for the Df test and once for the Fc call.
				bool empty = StringHelper.Df(this.Query.FP("FBStartUpdatedTime"));
				if(!empty)
				{
					this.QueryParams.Fc("Fromdatetime", this.Query.FP("FBStartUpdatedTime"));
				}
				empty = StringHelper.Df(this.Query.FP("FBEndUpdatedTime"));
				if(!empty)
				{
					this.QueryParams.Fc("ToDateTime", this.Query.FP("FBEndUpdatedTime"));
				}
				// The created-time pair goes to the same keys as the updated-time pair, so for
				// each key the last call made in this order is the one with the latest Fc call.
				empty = StringHelper.Df(this.Query.FP("FBStartCreatedTime"));
				if(!empty)
				{
					this.QueryParams.Fc("Fromdatetime", this.Query.FP("FBStartCreatedTime"));
				}
				empty = StringHelper.Df(this.Query.FP("FBEndCreatedTime"));
				if(!empty)
				{
					this.QueryParams.Fc("ToDateTime", this.Query.FP("FBEndCreatedTime"));
				}
				empty = StringHelper.Df(this.Query.FP("FBStartEventTime"));
				if(!empty)
				{
					this.QueryParams.Fc("Fromdatetime", this.Query.FP("FBStartEventTime"));
				}
				empty = StringHelper.Df(this.Query.FP("FBEndEventTime"));
				if(!empty)
				{
					this.QueryParams.Fc("ToDateTime", this.Query.FP("FBEndEventTime"));
				}
			}
			catch(DateException)
			{}
			// Fields is always taken from FBSelect. ConfigureAdInsights later lowercases this
			// entry to find its breakdown columns.
			this.QueryParams.Fc("Fields", this.Query.FP("FBSelect"));
		}
		
		/// <summary>
		/// For each column that Bg returns with an aggregate XPath, adds two entries to
		/// QueryParams: the XPath, and the column's internal name.
		/// </summary>
		private void AddAggregateXPaths()
		{
			// The filter is narrowed to the query's table and the connection object key before Bg
			// lists the columns.
			ColumnInfo filter = this.Request.Fd();
			filter.Fc("query:table", this.Query.FP("Table"));
			filter.Fc(ProviderConnection.ConnectionObjectKey, this.Connection.FP(ProviderConnection.ConnectionObjectKey));
			// Request is cast to IDataSource here. The cast throws InvalidCastException if Request
			// does not implement that interface.
			ColumnInfo[] columns = ((IDataSource)this.Request).Bg(new ProviderKeyHolder(), filter);
			int index = 0;
			while(index < columns.Length)
			{
				bool empty = StringHelper.Df(columns[index].FP("other:aggregatexpath"));
				if(!empty)
				{
					// The names end in "#", and each XPath entry is immediately followed by its
					// name entry, so the two stay paired in column order.
					this.QueryParams.Fc("RelativeAggregateXPaths#", columns[index].FP("other:aggregatexpath"));
					this.QueryParams.Fc("RelativeAggregateXPathName#", columns[index].FP("other:internalcolumnname"));
				}
				index++;
			}
		}
		
		/// <summary>
		/// Adds SearchTerms and Target only when Df is false for them, and always adds
		/// AggregateFormat.
		/// </summary>
		private void AddSearchParameters()
		{
			string format;
			bool empty = StringHelper.Df(this.SearchTerms);
			if(!empty)
			{
				this.QueryParams.Fc("SearchTerms", this.SearchTerms);
			}
			empty = StringHelper.Df(this.TargetValue);
			if(!empty)
			{
				this.QueryParams.Fc("Target", this.TargetValue);
			}
			// AggregateFormat defaults to "xml". A connection value replaces it in lower case, so
			// "JSON" becomes "json".
			format = "xml";
			empty = StringHelper.Df(this.Connection.FP("AggregateFormat"));
			if(!empty)
			{
				format = this.Connection.FP("AggregateFormat").ToLower();
			}
			this.QueryParams.Fc("AggregateFormat", format);
		}
		
		/// <summary>
		/// Picks Source first from operationname and then from RelationType. The RelationType input
		/// is compared case-sensitively against a fixed list of lowercase names.
		/// </summary>
		private void ConfigureRelation(string authenticateAsPage)
		{
			// relation stays "" when Df is true for the RelationType input. No branch matches "",
			// so only the operationname choice applies.
			string relation = "";
			bool differs = StringHelper.Df(this.Request.Bm("RelationType"));
			if(!differs)
			{
				relation = this.Request.Bm("RelationType");
			}
			// Only an operationname of exactly "facebookSearch" selects GenericSearch. Every other
			// value, including one for which Df is true, selects RelationSearch.
			differs = StringHelper.Df(this.Request.Bm("operationname")) || !this.Request.Bm("operationname").Equals("facebookSearch");
			if(!differs)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				base.Source = new RelationSearch();
			}
			differs = !relation.Equals("adaccounts");
			if(!differs)
			{
				this.ConfigureAdAccounts();
			}
			else
			{
				differs = !relation.Equals("adreportruns");
				if(!differs)
				{
					this.ConfigureAdReportRuns();
				}
				else
				{
					differs = !relation.Equals("adreportschedules");
					if(!differs)
					{
						this.ConfigureAdReportSchedules();
					}
					else
					{
						differs = !relation.Equals("ads");
						if(!differs)
						{
							this.ConfigureAds();
						}
						else
						{
							differs = !relation.Equals("adsets");
							if(!differs)
							{
								this.ConfigureAdSets();
							}
							else
							{
								differs = !relation.Equals("campaigns");
								if(!differs)
								{
									this.ConfigureCampaigns();
								}
								else
								{
									differs = !relation.Equals("comments");
									if(!differs)
									{
										this.ConfigureComments();
									}
									else
									{
										differs = !relation.Equals("conversions");
										if(!differs)
										{
											this.ConfigureConversions();
										}
										else
										{
											differs = !relation.Equals("events");
											if(!differs)
											{
												this.ConfigureEvents();
											}
											else
											{
												differs = !relation.Equals("feed");
												if(!differs)
												{
													this.ConfigureFeed();
												}
												else
												{
													differs = !relation.Equals("groups");
													if(!differs)
													{
														this.ConfigureGroups();
													}
													else
													{
														differs = !relation.Equals("inbox");
														if(!differs)
														{
															this.ConfigureInbox();
														}
														else
														{
															differs = !relation.Equals("insights");
															if(!differs)
															{
																// For insights, the Table query value decides the
																// path. When it equals "adinsights" after
																// lowercasing, ConfigureAdInsights runs; otherwise
																// ConfigureInsights runs.
																differs = !this.Query.FP("Table").ToLower().Equals("adinsights");
																if(!differs)
																{
																	this.ConfigureAdInsights();
																}
																else
																{
																	this.ConfigureInsights();
																}
															}
															else
															{
																differs = !relation.Equals("likes");
																if(!differs)
																{
																	this.ConfigureLikes();
																}
																else
																{
																	differs = !relation.Equals("messages");
																	if(!differs)
																	{
																		this.ConfigureMessages();
																	}
																	else
																	{
																		differs = !relation.Equals("newsfeed");
																		if(!differs)
																		{
																			this.ConfigureNewsFeed(authenticateAsPage);
																		}
																		else
																		{
																			differs = !relation.Equals("outbox");
																			if(!differs)
																			{
																				this.ConfigureOutbox();
																			}
																			else
																			{
																				differs = !relation.Equals("pages");
																				if(!differs)
																				{
																					this.ConfigurePages();
																				}
																				else
																				{
																					differs = !relation.Equals("photos");
																					if(!differs)
																					{
																						this.ConfigurePhotos();
																					}
																					else
																					{
																						differs = !relation.Equals("places");
																						if(!differs)
																						{
																							this.ConfigurePlaces();
																						}
																						else
																						{
																							differs = !relation.Equals("posts");
																							if(!differs)
																							{
																								this.ConfigurePosts();
																							}
																							else
																							{
																								differs = !relation.Equals("stats");
																								if(!differs)
																								{
																									this.ConfigureStats();
																								}
																								else
																								{
																									// A relation that matches none of these names leaves
																									// Source and QueryParams as they were set above.
																									differs = !relation.Equals("users");
																									if(!differs)
																									{
																										this.ConfigureUsers();
																									}
																								}
																							}
																						}
																					}
																				}
																			}
																		}
																	}
																}
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
		}
		
		/// <summary>
		/// With an ID, the ad account is fetched through GenericSearch. Without one, the source
		/// chosen earlier stays in place and nothing throws.
		/// </summary>
		private void ConfigureAdAccounts()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
		}
		
		/// <summary>
		/// With an ID, GenericSearch is used. Without one, the call throws when Df is true for the
		/// target.
		/// </summary>
		private void ConfigureAdSets()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				// The inverted flag means the throw happens when Df(TargetValue) is true.
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"adsets"});
				}
			}
		}
		
		/// <summary>
		/// Resolves the target for report runs in order of preference: an ID (GenericSearch), then
		/// the scheduledreportid input, then the existing target. If none of these is present, it
		/// throws.
		/// </summary>
		private void ConfigureAdReportRuns()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = StringHelper.Df(this.Request.Bm("scheduledreportid"));
				if(!empty)
				{
					// scheduledreportid replaces TargetValue and is written to QueryParams under
					// the lowercase key "target".
					this.TargetValue = this.Request.Bm("scheduledreportid");
					this.QueryParams.Fc("target", this.TargetValue);
				}
				else
				{
					empty = StringHelper.Df(this.TargetValue);
					if(!empty)
					{
						this.QueryParams.Fc("target", this.TargetValue);
					}
					else
					{
						throw ErrorMessages.CreateError("OperationException", "You must specify a ScheduledReportId to retrieve scheduled report runs.", new object[]{});
					}
				}
			}
		}
		
		/// <summary>
		/// Follows the same order as ConfigureAdReportRuns, but uses the adaccountid input as the
		/// target instead of scheduledreportid.
		/// </summary>
		private void ConfigureAdReportSchedules()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = StringHelper.Df(this.Request.Bm("adaccountid"));
				if(!empty)
				{
					this.TargetValue = this.Request.Bm("adaccountid");
					this.QueryParams.Fc("target", this.TargetValue);
				}
				else
				{
					empty = StringHelper.Df(this.TargetValue);
					if(!empty)
					{
						this.QueryParams.Fc("target", this.TargetValue);
					}
					else
					{
						throw ErrorMessages.CreateError("OperationException", "You must specify an AdAccountId to retrieve scheduled reports.", new object[]{});
					}
				}
			}
		}
		
		/// <summary>
		/// With an ID, GenericSearch is used. Without one, the call throws when Df is true for the
		/// target.
		/// </summary>
		private void ConfigureAds()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"ads"});
				}
			}
		}
		
		/// <summary>
		/// Requires a target and switches Source to AdInsightsSearch. It builds the Breakdowns list
		/// from the selected fields, checks which combinations of those fields are allowed, and
		/// adds the time range, ordering and filter parameters.
		/// </summary>
		private void ConfigureAdInsights()
		{
			bool hasAge;
			bool hasCountry;
			bool hasGender;
			bool hasPlacement;
			bool hasDevice;
			bool hasRegion;
			bool hasProduct;
			bool hasAdvertiserHours;
			bool hasAudienceHours;
			string breakdowns;
			int index;
			FacebookDate start;
			FacebookDate end;
			string interval;
			string extraParameters;
			bool flag = StringHelper.Df(this.TargetValue);
			if(!flag)
			{
				base.Source = new AdInsightsSearch();
				// The fields come from StringHelper.DO applied to the lowercased Fields entry with
				// ",". Each piece must match one of the names below exactly to count as a
				// breakdown.
				string[] fields = StringHelper.DO(this.QueryParams.FP("Fields").ToLower(), ",");
				hasAge = false;
				hasCountry = false;
				hasGender = false;
				hasPlacement = false;
				hasDevice = false;
				hasRegion = false;
				hasProduct = false;
				hasAdvertiserHours = false;
				hasAudienceHours = false;
				breakdowns = "";
				index = 0;
				// The breakdowns are appended in the order the fields appear. For example, fields
				// "name,gender,age" give "gender,age". A field named twice is appended twice.
				while(index < fields.Length)
				{
					flag = !fields[index].Equals("age");
					if(!flag)
					{
						hasAge = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "age";
					}
					flag = !fields[index].Equals("gender");
					if(!flag)
					{
						hasGender = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "gender";
					}
					flag = !fields[index].Equals("country");
					if(!flag)
					{
						hasCountry = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "country";
					}
					flag = !fields[index].Equals("placement");
					if(!flag)
					{
						hasPlacement = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "placement";
					}
					flag = !fields[index].Equals("impression_device");
					if(!flag)
					{
						hasDevice = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "impression_device";
					}
					flag = !fields[index].Equals("region");
					if(!flag)
					{
						hasRegion = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "region";
					}
					flag = !fields[index].Equals("product_id");
					if(!flag)
					{
						hasProduct = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "product_id";
					}
					flag = !fields[index].Equals("hourly_stats_aggregated_by_advertizer_time_zone");
					if(!flag)
					{
						hasAdvertiserHours = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "hourly_stats_aggregated_by_advertizer_time_zone";
					}
					flag = !fields[index].Equals("hourly_stats_aggregated_by_audience_time_zone");
					if(!flag)
					{
						hasAudienceHours = true;
						flag = breakdowns.Length <= 0;
						if(!flag)
						{
							breakdowns += ",";
						}
						breakdowns += "hourly_stats_aggregated_by_audience_time_zone";
					}
					index++;
				}
				// Age may only be combined with gender. For example, "age,country" throws here,
				// while "age,gender" passes every check.
				flag = !hasAge || !hasCountry && !hasPlacement && !hasDevice && !hasRegion && !hasProduct && !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				flag = !hasGender || !hasCountry && !hasPlacement && !hasDevice && !hasRegion && !hasProduct && !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				// Country may not be combined with any later breakdown. Gender and age are already
				// covered by the two checks above.
				flag = !hasCountry || !hasPlacement && !hasDevice && !hasRegion && !hasProduct && !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				// Placement may be combined with impression_device but with none of region,
				// product_id or the two hourly columns.
				flag = !hasPlacement || !hasRegion && !hasProduct && !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				flag = !hasRegion || !hasProduct && !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				flag = !hasProduct || !hasAdvertiserHours && !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				flag = !hasAdvertiserHours || !hasAudienceHours;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "In most cases you may only select one breakdown column at a time. Select either Age, Country, Gender, Placement, ImpressionDevice, Region, ProductId, HStatsByAdvertiserTZ, or HStatsByAudienceTZ. You may select both Age and Gender together. If you select ImpressionDevice, you must also select Placement.", new object[]{});
				}
				// impression_device requires placement. "impression_device" alone throws here,
				// while "placement,impression_device" passes.
				flag = !hasDevice ? true : hasPlacement;
				if(!flag)
				{
					throw ErrorMessages.CreateError("OperationException", "You must select both Placement and ImpressionDevice when selecting the ImpressionDevice column.", new object[]{});
				}
				// A time range is built only when Df is false for both datestart and dateend.
				// Otherwise datepreset is used, if Df is false for it.
				flag = StringHelper.Df(this.Request.Bm("datestart")) || StringHelper.Df(this.Request.Bm("dateend"));
				if(!flag)
				{
					try
					{
						FacebookDate parser = new FacebookDate();
						start = parser.D(this.Request.Bm("datestart"));
						end = parser.D(this.Request.Bm("dateend"));
						// The interval text has the form {'since':'<start as yyyy-MM-dd>',
						// 'until':'<end as yyyy-MM-dd>'}. Both ends are produced by SB with that
						// format.
						interval = "{" + "'since':'" + start.SB("yyyy-MM-dd") + "'" + 
							", 'until':'" + end.SB("yyyy-MM-dd") + "'}";
						this.QueryParams.Fc("TimeInterval", interval);
					}
					catch(System.Exception error)
					{
						// Any failure while handling the dates is turned into an
						// HttpClientException that carries the text from StringHelper.Tm.
						throw new HttpClientException(StringHelper.Tm(error));
					}
				}
				else
				{
					flag = StringHelper.Df(this.Request.Bm("datepreset"));
					if(!flag)
					{
						this.QueryParams.Fc("DatePreset", this.Request.Bm("datepreset"));
					}
				}
				extraParameters = "";
				// FBReportOrderBy and FBReportFilter are concatenated directly, with no separator,
				// into one ExtraUrlParameters value.
				extraParameters += this.Query.FP("FBReportOrderBy");
				extraParameters += this.Query.FP("FBReportFilter");
				// Breakdowns is added even when it is "", meaning no breakdown field was selected.
				this.QueryParams.Fc("Breakdowns", breakdowns);
				this.QueryParams.Fc("ExtraUrlParameters", extraParameters);
				this.QueryParams.Fc("TimeIncrement", this.Request.Bm("timeincrement"));
				this.QueryParams.Fc("Level", this.Request.Bm("level"));
			}
			else
			{
				throw ErrorMessages.CreateError("OperationException", "A target must be specified to perform this operation.", new object[]{"reportstats"});
			}
		}
		
		/// <summary>
		/// With an ID, GenericSearch is used. Without one, the call throws when Df is true for the
		/// target.
		/// </summary>
		private void ConfigureCampaigns()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"campaigns"});
				}
			}
		}
		
		/// <summary>
		/// This follows the same ID-or-target rule as campaigns, applied to comments.
		/// </summary>
		private void ConfigureComments()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"comments"});
				}
			}
		}
		
		/// <summary>
		/// Builds an ExtraUrlParameters string of "&amp;name=value" pairs from StartTime, EndTime
		/// and AggregateDays. For example, StartTime and AggregateDays 7 give
		/// "&amp;start_time=&lt;SI of the parsed time&gt;&amp;aggregate_days=7".
		/// </summary>
		private void ConfigureConversions()
		{
			string parameters = "";
			bool empty = StringHelper.Df(this.Request.Bm("StartTime"));
			if(!empty)
			{
				// StartTime and EndTime go through StringHelper.DD and SI. AggregateDays is
				// appended exactly as given.
				parameters = parameters + "&start_time=" + StringHelper.DD(this.Request.Bm("StartTime"), null).SI();
			}
			empty = StringHelper.Df(this.Request.Bm("EndTime"));
			if(!empty)
			{
				parameters = parameters + "&end_time=" + StringHelper.DD(this.Request.Bm("EndTime"), null).SI();
			}
			empty = StringHelper.Df(this.Request.Bm("AggregateDays"));
			if(!empty)
			{
				parameters = parameters + "&aggregate_days=" + this.Request.Bm("AggregateDays");
			}
			// The target check runs after the string is built. The parsing above can therefore
			// fail before this check is reached.
			empty = !StringHelper.Df(this.TargetValue);
			if(!empty)
			{
				throw ErrorMessages.CreateError("OperationException", "A target must be specified to perform this operation.", new object[]{"conversionstatistics"});
			}
			this.QueryParams.Fc("ExtraUrlParameters", parameters);
			// Fc is called with just the key names Fromdatetime and ToDateTime, the two keys
			// AddDateFilters writes.
			this.QueryParams.Fc("Fromdatetime");
			this.QueryParams.Fc("ToDateTime");
		}
		
		/// <summary>
		/// An ID or search terms send the query to GenericSearch with Type "events". Otherwise, if
		/// Df is true for the target, it falls back to "me" when there is an access token, and
		/// throws when there is none.
		/// </summary>
		private void ConfigureEvents()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID")) && StringHelper.Df(this.SearchTerms);
			if(!empty)
			{
				this.QueryParams.Fc("Type", "events");
				base.Source = new GenericSearch();
			}
			else
			{
				// When Df is false for the target, neither branch runs and the existing Target
				// entry stays as it is.
				empty = StringHelper.Df(this.TargetValue);
				if(empty)
				{
					empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
					if(!empty)
					{
						this.QueryParams.Fc("Target", "me");
					}
					else
					{
						throw ErrorMessages.CreateError("OperationException", "Either an Id, Target, or SearchTerms must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{"events"});
					}
				}
			}
		}
		
		/// <summary>
		/// Leaves QueryParams untouched when a target exists. Otherwise it uses "me" if there is an
		/// access token, and throws if there is not.
		/// </summary>
		private void ConfigureFeed()
		{
			bool empty = StringHelper.Df(this.TargetValue);
			if(!empty)
			{
			}
			else
			{
				empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
				if(!empty)
				{
					this.QueryParams.Fc("Target", "me");
				}
				else
				{
					throw ErrorMessages.CreateError("OperationException", "Either a target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{});
				}
			}
		}
		
		/// <summary>
		/// Follows the same rules as ConfigureEvents, with Type "groups".
		/// </summary>
		private void ConfigureGroups()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID")) && StringHelper.Df(this.SearchTerms);
			if(!empty)
			{
				this.QueryParams.Fc("Type", "groups");
				base.Source = new GenericSearch();
			}
			else
			{
				empty = StringHelper.Df(this.TargetValue);
				if(empty)
				{
					empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
					if(!empty)
					{
						this.QueryParams.Fc("Target", "me");
					}
					else
					{
						throw ErrorMessages.CreateError("OperationException", "Either an Id, Target, or SearchTerms must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{"groups"});
					}
				}
			}
		}
		
		/// <summary>
		/// Only an ID changes anything, switching Source to GenericSearch. Without one, the earlier
		/// source stays and nothing throws.
		/// </summary>
		private void ConfigureInbox()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
		}
		
		/// <summary>
		/// An ID selects InsightSearch. Without one, the call throws when Df is true for the
		/// target.
		/// </summary>
		private void ConfigureInsights()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new InsightSearch();
			}
			else
			{
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"insights"});
				}
			}
		}
		
		/// <summary>
		/// Follows the same target-or-"me" rule as ConfigureFeed.
		/// </summary>
		private void ConfigureLikes()
		{
			bool empty = StringHelper.Df(this.TargetValue);
			if(!empty)
			{
			}
			else
			{
				empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
				if(!empty)
				{
					this.QueryParams.Fc("Target", "me");
				}
				else
				{
					throw ErrorMessages.CreateError("OperationException", "Either a target must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{});
				}
			}
		}
		
		/// <summary>
		/// An ID selects GenericSearch. Without one, the call throws when Df is true for the
		/// target.
		/// </summary>
		private void ConfigureMessages()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = !StringHelper.Df(this.TargetValue);
				if(!empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"messages"});
				}
			}
		}
		
		/// <summary>
		/// RelationType is changed to "feed" only when Df is false for the AuthenticateAsPage value
		/// read in Execute. Otherwise the query is left as it was.
		/// </summary>
		private void ConfigureNewsFeed(string authenticateAsPage)
		{
			bool empty = StringHelper.Df(authenticateAsPage);
			if(!empty)
			{
				this.QueryParams.Fc("RelationType", "feed");
			}
		}
		
		/// <summary>
		/// Follows the same rule as ConfigureInbox: only an ID switches Source to GenericSearch.
		/// </summary>
		private void ConfigureOutbox()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
		}
		
		/// <summary>
		/// Type is always "pages". A parentid without an ID lists that page's global brand children
		/// through RelationSearch. With neither ID nor search terms, the ID falls back to
		/// "facebook".
		/// </summary>
		private void ConfigurePages()
		{
			this.QueryParams.Fc("Type", "pages");
			// The branch is taken only when Df is false for parentid and true for ID. An ID given
			// alongside parentid therefore wins, and parentid is ignored.
			bool flag = StringHelper.Df(this.Request.Bm("parentid")) || !StringHelper.Df(this.Request.Bm("ID"));
			if(!flag)
			{
				this.QueryParams.Fc("Target", this.Request.Bm("parentid"));
				this.QueryParams.Fc("RelationType", "global_brand_children");
				base.Source = new RelationSearch();
			}
			else
			{
				flag = !StringHelper.Df(this.Request.Bm("ID")) || !StringHelper.Df(this.SearchTerms);
				if(!flag)
				{
					this.QueryParams.Fc("ID", "facebook");
				}
			}
		}
		
		/// <summary>
		/// Source is always RelationSearch. With a target, the relation is "photos" on that target;
		/// without one, it is "photos/uploaded" on the default target.
		/// </summary>
		private void ConfigurePhotos()
		{
			base.Source = new RelationSearch();
			bool empty = StringHelper.Df(this.TargetValue);
			if(!empty)
			{
				this.QueryParams.Fc("Target", this.TargetValue);
				this.QueryParams.Fc("RelationType", "photos");
			}
			else
			{
				this.QueryParams.Fc("RelationType", "photos/uploaded");
			}
		}
		
		/// <summary>
		/// Type is "pages". With neither ID nor search terms, the ID falls back to the fixed value
		/// below.
		/// </summary>
		private void ConfigurePlaces()
		{
			this.QueryParams.Fc("Type", "pages");
			bool flag = !StringHelper.Df(this.Request.Bm("ID")) || !StringHelper.Df(this.SearchTerms);
			if(!flag)
			{
				this.QueryParams.Fc("ID", "166793820034304");
			}
		}
		
		/// <summary>
		/// An ID selects GenericSearch. Otherwise Df being true for the target makes the call
		/// throw.
		/// </summary>
		private void ConfigureStats()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				base.Source = new GenericSearch();
			}
			else
			{
				empty = StringHelper.Df(this.TargetValue);
				if(empty)
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or a target must be specified to retrieve {0}.", new object[]{"stats"});
				}
			}
		}
		
		/// <summary>
		/// An ID sets Type "users" and GenericSearch. Otherwise the target-or-"me" rule of
		/// ConfigureFeed applies, and it throws without a token.
		/// </summary>
		private void ConfigurePosts()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID"));
			if(!empty)
			{
				this.QueryParams.Fc("Type", "users");
				base.Source = new GenericSearch();
			}
			else
			{
				empty = StringHelper.Df(this.TargetValue);
				if(empty)
				{
					empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
					if(!empty)
					{
						this.QueryParams.Fc("Target", "me");
					}
					else
					{
						throw ErrorMessages.CreateError("OperationException", "Either an Id, Target, or SearchTerms must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{"users"});
					}
				}
			}
		}
		
		/// <summary>
		/// An ID or search terms set Type "users". With neither, the ID becomes "me" when there is
		/// an access token; otherwise the call throws. Source itself is not changed here.
		/// </summary>
		private void ConfigureUsers()
		{
			bool empty = StringHelper.Df(this.Request.Bm("ID")) && StringHelper.Df(this.SearchTerms);
			if(!empty)
			{
				this.QueryParams.Fc("Type", "users");
			}
			else
			{
				empty = StringHelper.Df(RequestDefaults.GetAccessToken(this.Connection));
				if(!empty)
				{
					this.QueryParams.Fc("ID", "me");
				}
				else
				{
					throw ErrorMessages.CreateError("OperationException", "Either an Id or SearchTerms must be specified or an access token must be set in the connection string to retrieve {0}.", new object[]{"users"});
				}
			}
		}
		
		/// <summary>
		/// Receives each row for the operation. The record must be a RecordWrapper, otherwise the
		/// cast throws InvalidCastException, and the row from its t() call is appended to Records.
		/// </summary>
		public void AddRow(ColumnInfo record)
		{
			ResultRow row = ((RecordWrapper)record).t();
			this.Records.Add(row);
		}
	}

	/// <summary>
	/// Tests the connection by running a RelationSearch against "me" with a limit of 1. Any failure
	/// is reported as a TestConnectionException.
	/// </summary>
	internal class FacebookConnectionTester : RecordPager , IOperation
	{
		public void Execute(ActionContext context)
		{
			this.Start(context);
			// This checks the AccessToken entry of QueryParams. When Df is true for it, no request
			// is made and the general authentication message is thrown.
			bool missing = StringHelper.Df(this.QueryParams.FP("AccessToken"));
			if(!missing)
			{
				try
				{
					this.QueryParams.Fc("Target", "me");
					// An empty RelationType together with Limit "1" keeps the test request down to
					// the target "me" and one row.
					this.QueryParams.Fc("RelationType", "");
					this.QueryParams.Fc("Limit", "1");
					((IDataSource)context).BQ(new RelationSearch(), this.QueryParams);
				}
				catch(System.Exception e)
				{
					// Any exception from the request, of whatever type, is wrapped with the text
					// from StringHelper.Tm. The original exception type is lost.
					throw ErrorMessages.CreateError("TestConnectionException", "Could not authenticate to Facebook: {0}.", new object[]{StringHelper.Tm(e)});
				}
			}
			else
			{
				throw ErrorMessages.CreateError("TestConnectionException", "Could not authenticate to Facebook. Refer to the help documentation for instructions on authenticating to Facebook.", new object[]{});
			}
		}
		
		/// <summary>
		/// The descriptor states that this operation needs no inputs and returns no outputs.
		/// </summary>
		public string GetOperationInfo()
		{
			StringAppender info = new StringAppender();
			info.Fg("<mirorel:info                     desc='Tests the connection to Facebook.'>");
			info.Fg("<input name='*'               desc='No input should be necessary.' />");
			info.Fg("<output name='*'              desc='No output should be necessary.' />");
			info.Fg("</mirorel:info>");
			string result = info.ToString();
			return result;
		}
	}

	/// <summary>
	/// Applies the page token when required, then runs FetchRows and CopyWritableColumns. Next it
	/// runs InitializeFromRequest with a WallPostCommand and this object as the row sink, and
	/// finally BuildPage.
	/// </summary>
	internal class FacebookDynamicOperation : RecordPager , IOperation , IRowSink
	{
		public void Execute(ActionContext context)
		{
			this.Start(context);
			bool skip = !RequestDefaults.ShouldAuthenticateAsPage(this.Connection);
			if(!skip)
			{
				RequestDefaults.ApplyPageToken(this.Request, this.Connection, this.QueryParams);
			}
			// FetchRows and CopyWritableColumns run before InitializeFromRequest, in this order,
			// so the command starts from rows and columns that are already loaded.
			this.FetchRows();
			this.CopyWritableColumns();
			try
			{
				this.InitializeFromRequest(new WallPostCommand(), this.QueryParams, this);
			}
			catch(HttpClientException e)
			{
				// An HttpClientException is wrapped in a new one, and BuildPage is skipped.
				throw new HttpClientException(e);
			}
			this.BuildPage();
		}
		public string GetOperationInfo()
		{
			StringAppender info = new StringAppender();
			info.Fg("<mirorel:info                     desc='Performs a FacebookOps operation.'>");
			info.Fg("<input name='*'               desc='There may be many inputs specified for many different column names.' />");
			info.Fg("<output name='id'             desc='Id of the returned entity.' />");
			info.Fg("<output name='*'              desc='Entities may be returned with many values.' />");
			info.Fg("</mirorel:info>");
			string result = info.ToString();
			return result;
		}
		/// <summary>
		/// Follows the same rule as FacebookOperation.AddRow: the record must be a RecordWrapper,
		/// and its t() row is appended to Records.
		/// </summary>
		public void AddRow(ColumnInfo record)
		{
			ResultRow row = ((RecordWrapper)record).t();
			this.Records.Add(row);
		}
	}

	/// <summary>
	/// Shared helpers for Facebook requests: input descriptor fragments, conversion of dates to
	/// Unix time, required-input lookup, and turning a Facebook error response into an
	/// HttpClientException.
	/// </summary>
	internal class FacebookRequestBase : ServiceBase
	{
		/// <summary>
		/// These are descriptor fragments for the inputs that several operations share. The Version
		/// input defaults to "2.2".
		/// </summary>
		protected internal static string CommonInputs = "<input name='AccessToken' desc='The OAUTH access token. If empty will use default token.' />"
			                                  + "<input name='Version' desc='The Graph API version to use.' default='2.2' />";
		/// <summary>
		/// This fragment describes the date range inputs, which also accept a Unix timestamp.
		/// </summary>
		protected internal static string DateRangeInputs = "<input name='Fromdatetime'   desc='A datetime representing the earliest date to start the search from. " +
			                                      "This can alternatively be input as a Unix Timestamp.' />" +
			                                 "<input name='ToDateTime'     desc='A datetime representing the latest date to search up until. " +
			                                      "This can alternatively be input as a Unix Timestamp.' />";
		protected internal static string LocationInputs = "<input name='Location'       desc='Location of the place to search for. May be used instead of a latitude and longitude.' />" +
			                                 "<input name='Latitude'       desc='Latitude of the place to search for.' />" +
			                                 "<input name='Longitude'      desc='Longitude of the place to search for.' />" +
			                                 "<input name='Distance'       desc='Distance to search from the location, units are in meters.' />";
		protected internal ActionContext Context;
		/// <summary>
		/// Filled only by StoreResponse and cleared at the start of each ThrowFacebookError call.
		/// It holds the records parsed from a JSON error.
		/// </summary>
		private ItemList<ColumnInfo> errorRecords = new ItemList<ColumnInfo>();
		
		/// <summary>
		/// A value that int.Parse accepts is returned unchanged; for example "1500000000" comes
		/// back as is. Any other value goes through FacebookDate.W and SB(""), and the result is
		/// counted as whole seconds since the Unix epoch taken as local time.
		/// </summary>
		public string ToUnixTime(string value)
		{
			try
			{
				int.Parse(value);
				return value;
			}
			catch(System.Exception)
			{
				// Values outside the int range, such as "3000000000", fail int.Parse and also
				// reach this date path.
				try
				{
					FacebookDate date = FacebookDate.W(value);
					string text = date.SB("");
					System.TimeSpan span = System.DateTime.Parse(text) - new System.DateTime(1970, 1, 1).ToLocalTime();
					// The cast to int drops the fractional part of the seconds.
					int seconds = (int)span.TotalSeconds;
					return seconds + "";
				}
				catch(System.Exception e)
				{
					// If either the date path or DateTime.Parse fails, the error is rethrown
					// wrapped in an HttpClientException.
					throw new HttpClientException(e);
				}
			}
		}
		
		/// <summary>
		/// Gives the text from SB("") of the FacebookDate that date.D returns for the value.
		/// </summary>
		public string FormatDate(FacebookDate date, string value)
		{
			FacebookDate parsed = date.D(value);
			string text = parsed.SB("");
			return text;
		}
		
		/// <summary>
		/// Throws a CoreException naming the input when Df is true for it. Otherwise it looks the
		/// input up a second time and returns that value.
		/// </summary>
		public string GetRequiredInput(string name, ActionContext context)
		{
			bool present = !StringHelper.Df(context.Bm(name));
			if(!present)
			{
				throw ErrorMessages.CreateError("CoreException","The input {0} is required for this operation.", new object[]{name});
			}
			string value = context.Bm(name);
            return value;
		}
		
		/// <summary>
		/// Always throws an HttpClientException. The message comes from the JSON error in the
		/// response when one can be read, and defaultMessage is used otherwise.
		/// </summary>
		public void ThrowFacebookError(string response, string defaultMessage)
		{
			string message = "";
			// The response is parsed only when Df is false for it and it starts with "{" and ends
			// with "}". Any other text goes straight to defaultMessage.
			bool flag = StringHelper.Df(response) || !response.StartsWith("{") || !response.EndsWith("}");
			if(!flag)
			{
				this.errorRecords.Clear();
				JsonBase parser = new JsonBase(this.Context);
				// This object is set as the parser's handler, and its StoreResponse adds to
				// errorRecords. The records are read from the "/json/error" path.
				parser.SetHandler(this);
				parser.ConvertSingle(response, new CaseInsensitiveMap(), "/json/error", true);
				flag = this.errorRecords.y() <= 0;
				if(!flag)
				{
					ColumnInfo error = this.errorRecords.s(0);
					// error_user_msg is used in preference to message. A field is used only when
					// FY gives exactly 1 for it and Df is false for its value.
					flag = error.FY("error_user_msg") != 1 || StringHelper.Df(error.FP("error_user_msg"));
					if(!flag)
					{
						message = error.FP("error_user_msg");
					}
					else
					{
						flag = error.FY("message") != 1 || StringHelper.Df(error.FP("message"));
						if(!flag)
						{
							message = error.FP("message");
						}
					}
					flag = error.FY("type") != 1 || StringHelper.Df(error.FP("type"));
					if(!flag)
					{
						// The type, code and Subcode are appended in this order. For example,
						// message "Bad request", type "X" and code "100" give "Bad request Type: X
						// Code: 100".
						message = message + " Type: " + error.FP("type");
					}
					flag = error.FY("code") != 1 || StringHelper.Df(error.FP("code"));
					if(!flag)
					{
						message = message + " Code: " + error.FP("code");
					}
					flag = error.FY("Subcode") != 1 || StringHelper.Df(error.FP("Subcode"));
					if(!flag)
					{
						message = message + " Subcode: " + error.FP("Subcode");
					}
				}
			}
			// defaultMessage is used when nothing usable was found, including when the JSON
			// yielded no error record at all.
			flag = !StringHelper.Df(message);
			if(!flag)
			{
				message = defaultMessage;
			}
			throw new HttpClientException(message);
		}
		
		/// <summary>
		/// Adds the context's Fc() result to errorRecords, which is the only place the class adds
		/// to that list.
		/// </summary>
		public void StoreResponse(ActionContext context)
		{
			this.errorRecords.Add(context.Fc());
		}
		
		public void OnResultsReceived(ColumnList<ColumnInfo> results) {}
	}
}

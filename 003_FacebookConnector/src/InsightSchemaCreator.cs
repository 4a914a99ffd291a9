/*
 * Generates a schema file for one insights metric by fetching a sample of that metric's data and
 * turning the value fields it returns into typed columns. Execute runs the steps in a fixed order:
 * it starts the request, refreshes the access token when needed, checks the connection, builds the
 * schema text and writes it to disk. BuildSchema maps the insight name to a MetricKind, takes its
 * period list from GetPeriodValues and fills the inherited RequestParams. It then runs the
 * insights operation and infers one column per distinct value field in the rows. SaveSchema writes
 * the text into the Location folder and reports the file path through the context outputs.
 */
using System;
using System.IO;

namespace FacebookConnector
{
	/// <summary>
	/// Request handler whose two public entry points are GetDescription and Execute. It declares no
	/// fields of its own, so the state shared between its methods is the inherited Connection,
	/// Context and RequestParams, and the local values each method passes to the next.
	/// </summary>
	internal class InsightSchemaCreator : ReportRequestBase, IRequestHandler
	{
		/// <summary>
		/// Metrics this creator can build a schema for. ParseMetricKind maps an upper-case,
		/// underscore-separated insight name to one of these members. GetPeriodValues sorts the
		/// members into groups that share a list of allowed periods.
		/// </summary>
		public enum MetricKind
		{
			PageConsumptions,
			PageConsumptionsByConsumptionType,
			PageConsumptionsByConsumptionTypeUnique,
			PageConsumptionsUnique,
			PageEngagedUsers,
			PageFanAdds,
			PageFanAddsUnique,
			PageFanRemoves,
			PageFanRemovesUnique,
			PageFans,
			PageFansByLikeSource,
			PageFansByLikeSourceUnique,
			PageFansByUnlikeSourceUnique,
			PageFansCity,
			PageFansCountry,
			PageFansGenderAge,
			PageFansLocale,
			PageFansOnline,
			PageFansOnlinePerDay,
			PageImpressions,
			PageImpressionsByAgeGenderUnique,
			PageImpressionsByCityUnique,
			PageImpressionsByCountryUnique,
			PageImpressionsByLocaleUnique,
			PageImpressionsByPaidNonPaid,
			PageImpressionsByPaidNonPaidUnique,
			PageImpressionsByStoryType,
			PageImpressionsByStoryTypeUnique,
			PageImpressionsFrequencyDistribution,
			PageImpressionsOrganic,
			PageImpressionsOrganicUnique,
			PageImpressionsPaid,
			PageImpressionsPaidUnique,
			PageImpressionsUnique,
			PageImpressionsViral,
			PageImpressionsViralFrequencyDistribution,
			PageImpressionsViralUnique,
			PageNegativeFeedback,
			PageNegativeFeedbackByType,
			PageNegativeFeedbackByTypeUnique,
			PageNegativeFeedbackUnique,
			PagePlacesCheckinMobile,
			PagePlacesCheckinMobileUnique,
			PagePlacesCheckinTotal,
			PagePlacesCheckinTotalUnique,
			PagePlacesCheckinsByAgeGender,
			PagePlacesCheckinsByCountry,
			PagePlacesCheckinsByLocale,
			PagePositiveFeedbackByType,
			PagePositiveFeedbackByTypeUnique,
			PagePostsImpressions,
			PagePostsImpressionsByPaidNonPaid,
			PagePostsImpressionsByPaidNonPaidUnique,
			PagePostsImpressionsFrequencyDistribution,
			PagePostsImpressionsOrganic,
			PagePostsImpressionsOrganicUnique,
			PagePostsImpressionsPaid,
			PagePostsImpressionsPaidUnique,
			PagePostsImpressionsUnique,
			PagePostsImpressionsViral,
			PagePostsImpressionsViralUnique,
			PageStories,
			PageStoriesByStoryType,
			PageStorytellers,
			PageStorytellersByAgeGender,
			PageStorytellersByCity,
			PageStorytellersByCountry,
			PageStorytellersByLocale,
			PageStorytellersByStoryType,
			PageTabViewsLoginTop,
			PageTabViewsLoginTopUnique,
			PageTabViewsLogoutTop,
			PageVideoCompleteViews30s,
			PageVideoCompleteViews30sAutoplayed,
			PageVideoCompleteViews30sClickToPlay,
			PageVideoCompleteViews30sOrganic,
			PageVideoCompleteViews30sPaid,
			PageVideoCompleteViews30sRepeatViews,
			PageVideoCompleteViews30sUnique,
			PageVideoRepeatViews,
			PageVideoViewTime,
			PageVideoViews,
			PageVideoViewsAutoplayed,
			PageVideoViewsClickToPlay,
			PageVideoViewsOrganic,
			PageVideoViewsPaid,
			PageVideoViewsUnique,
			PageViews,
			PageViewsExternalReferrals,
			PageViewsLogin,
			PageViewsLoginUnique,
			PageViewsLogout,
			PageViewsUnique,
			PostConsumptions,
			PostConsumptionsByType,
			PostConsumptionsByTypeUnique,
			PostConsumptionsUnique,
			PostEngagedUsers,
			PostImpressions,
			PostImpressionsByPaidNonPaid,
			PostImpressionsByPaidNonPaidUnique,
			PostImpressionsByStoryType,
			PostImpressionsByStoryTypeUnique,
			PostImpressionsFan,
			PostImpressionsFanPaid,
			PostImpressionsFanPaidUnique,
			PostImpressionsFanUnique,
			PostImpressionsOrganic,
			PostImpressionsOrganicUnique,
			PostImpressionsPaid,
			PostImpressionsPaidUnique,
			PostImpressionsUnique,
			PostImpressionsViral,
			PostImpressionsViralUnique,
			PostNegativeFeedback,
			PostNegativeFeedbackByType,
			PostNegativeFeedbackByTypeUnique,
			PostNegativeFeedbackUnique,
			PostStories,
			PostStoriesByActionType,
			PostStorytellers,
			PostStorytellersByActionType,
			PostVideoAvgTimeWatched,
			PostVideoCompleteViewsOrganic,
			PostVideoCompleteViewsOrganicUnique,
			PostVideoCompleteViewsPaid,
			PostVideoCompleteViewsPaidUnique,
			PostVideoRetentionGraph,
			PostVideoRetentionGraphAutoplayed,
			PostVideoRetentionGraphClickedToPlay,
			PostVideoViewTimeByAgeBucketAndGender,
			PostVideoViewTimeByCountryId,
			PostVideoViewTimeByDistributionType,
			PostVideoViewTimeByRegionId,
			PostVideoViewsByDistributionType,
			PostVideoViewsOrganic,
			PostVideoViewsOrganicUnique,
			PostVideoViewsPaid,
			PostVideoViewsPaidUnique
		}

		/// <summary>
		/// Returns the operation's self-description as one markup string. It lists the five inputs
		/// that BuildSchema reads and the three outputs the operation declares. Each Append adds an
		/// element with no separator, so the whole description comes back as a single line.
		/// </summary>
		public string GetDescription()
		{
			TextBuilder b = new TextBuilder();
			b.Append("<mirorel:info                     desc='Creates the schema for the tables specified at the Location connection string property.'>");
			b.Append("<input name='InsightName'     desc='The name of the insight to create a table for.' />");
			b.Append("<input name='Target'          desc='The default target for this insight.' />");
			b.Append("<input name='Description'     desc='An optional description for the insight. This will override the description that comes from the data source.' />");
			b.Append("<input name='FromDateTime'     desc='The from date-and-time value. This will override the Periods input and in some insights is required.' />");
			b.Append("<input name='ToDateTime'       desc='The to date-and-time value. This will override the Periods input and in some insights is required.' />");
			b.Append("<output name='Result' \t\t\t   desc='Success or Failure.'/>");
			b.Append("<output name='SchemaFile' \t   desc='The generated schema file.'/>");
			b.Append("<output name='Columns' \t\t   desc='The number of columns found.'/>");
			b.Append("</mirorel:info>");
			string c = b.ToString();
			return c;
		}

		/// <summary>
		/// Entry point for one request. Any exception thrown by a step stops the rest, so no file
		/// is written when validation or the sample fetch fails.
		/// </summary>
		public void Execute(IRequestContext context)
		{
			// Begin is called before anything else because every later step reads the inherited
			// Connection, Context or RequestParams.
			base.Begin(context);
			// The refresh runs before ValidateConnection, so the empty-token check sees the token
			// as it stands after any refresh.
			if (AccessTokenHelper.NeedsRefresh(Connection))
			{
				AccessTokenHelper.Refresh(Context, Connection, RequestParams);
			}

			// Validation comes before BuildSchema, which issues a live request, and before
			// SaveSchema, which needs the Location folder.
			ValidateConnection(Connection);
			string schema = BuildSchema(context);
			SaveSchema(schema, context);
		}

		/// <summary>
		/// Enforces the two preconditions for building a schema: a non-empty access token and a
		/// non-empty Location property. The token is checked first, so a session that lacks both
		/// reports only the token error. Both failures use the same localized message key.
		/// </summary>
		private void ValidateConnection(ConnectionSession session)
		{
			if (Strings.IsNullOrEmpty(AccessTokenHelper.GetAccessToken(session)))
			{
				throw MessageLocalizer.CreateException("CreateInsightSchemaException", "The OAuth Access Token must be specified to perform this operation.", new object[0]);
			}

			if (Strings.IsNullOrEmpty(session.GetConnectionProperty("Location")))
			{
				throw MessageLocalizer.CreateException("CreateInsightSchemaException", "You must specify the Location connection string property to indicate where the schema file will be saved.", new object[0]);
			}
		}

		/// <summary>
		/// One inferred column of the schema. BuildSchema creates it from a single value field of a
		/// sample row and later writes it out as one attr element.
		/// </summary>
		private struct InsightColumn
		{
			public string ColumnName;
			/// <summary>
			/// Holds "string", "integer" or "double" on the value-field path. On the single-value
			/// path it is set only when the value is numeric and otherwise stays null.
			/// </summary>
			public string DataType;
			public string Description;
		}

		/// <summary>
		/// Fetches a sample for the requested insight and builds the complete schema text from it.
		/// The request parameters are set before the call so that the sample uses the same insight,
		/// target and date range that the schema will later query. Columns are collected in the
		/// order they are first seen across the rows. The text is then assembled around them: fixed
		/// key columns, inferred columns, inputs and a GET script.
		/// </summary>
		private string BuildSchema(IRequestContext context)
		{
			// The name is lowercased here for the request parameter and uppercased further down
			// for the metric lookup and the schema title.
			string insightName = context.GetInput("InsightName").ToLower();
			string target = context.GetInput("Target");
			string description = context.GetInput("Description");
			string toDateTime = context.GetInput("ToDateTime");
			string fromDateTime = context.GetInput("FromDateTime");
			// The request always gets the lowercase form. For example, an input of "PAGE_FANS" is
			// sent as "page_fans".
			RequestParams.Set("InsightName", insightName);
			insightName = insightName.ToUpper();
			// An unrecognised name does not fail. ParseMetricKind returns PageConsumptions for it,
			// and the rest of the method then uses that metric's periods.
			MetricKind kind = ParseMetricKind(insightName);
			string periods = GetPeriodValues(kind);
			// For example, "day,week,days_28" splits into three entries, and "lifetime" splits
			// into one.
			string[] periodList = Strings.Split(periods, ",");
			// The sample request uses the last listed period: "days_28" for the three-period
			// group, and "lifetime" or "day" for the single-period groups. The schema's default
			// period further down is the first entry instead.
			RequestParams.Set("Period", periodList[periodList.Length - 1]);
			RequestParams.Set("Target", target);
			RequestParams.Set("Fromdatetime", fromDateTime);
			RequestParams.Set("ToDateTime", toDateTime);
			// Runs the insights operation synchronously with the prepared parameters and receives
			// its rows as parameter bags. The inherited Context is cast to CommandRunner, so any
			// other context type throws InvalidCastException at this point.
			IParameterBag[] rows = ((CommandRunner)Context).RunOperation(new InsightsConnector(), RequestParams);
			// Columns in order of discovery. This order becomes the order of the attr elements in
			// the schema.
			ValueList<InsightColumn> columns = new ValueList<InsightColumn>();
			// Raw field names already turned into columns, such as "value_us", or "Value" on the
			// single-value path. A field that appears in several rows therefore yields one column,
			// and its type comes from the first row in which it appears.
			ValueList<string> seenNames = new ValueList<string>();
			for (int rowIndex = 0; rowIndex < rows.Length; rowIndex++)
			{
				IParameterBag row = rows[rowIndex];
				// An explicit Description input always wins. Otherwise the first row with a
				// non-empty description supplies it, and later rows do not replace it. Normalize
				// is reapplied on every row.
				if (Strings.IsNullOrEmpty(description))
				{
					description = row.GetValue("description");
				}

				description = Strings.Normalize(description);
				// 6 is the length of "value_" and 13 is the length of "values_value_". Stripping
				// that many characters leaves only the suffix: "value_us" and "values_value_us"
				// both become "us".
				int prefixLength = 6;
				string[] valueNames = row.GetNamesLike("value_*");
				// The nested "values_value_" form is looked up only when a row has no plain
				// "value_" fields. The two forms are never mixed within one row.
				if (valueNames.Length == 0)
				{
					valueNames = row.GetNamesLike("values_value_*");
					prefixLength = 13;
				}

				if (valueNames.Length > 0)
				{
					for (int nameIndex = 0; nameIndex < valueNames.Length; nameIndex++)
					{
						// Skipping a repeated field keeps the first row's column and inferred
						// type, even if a later row holds a value that would infer differently.
						if (seenNames.Contains(valueNames[nameIndex]))
						{
							continue;
						}

						InsightColumn column = default(InsightColumn);
						column.DataType = "string";
						// Removes the prefix measured above, so the column name is just the
						// breakdown key that follows it.
						column.ColumnName = valueNames[nameIndex].Substring(prefixLength);
						// A field named exactly "value_" or "values_value_" has nothing after the
						// prefix. No column is produced for it, and it is not added to seenNames.
						if (Strings.IsNullOrEmpty(column.ColumnName))
						{
							continue;
						}

						// Only these four country-broken-down metrics have their column names
						// uppercased. For example, "us" becomes "US", while other metrics keep the
						// key's case exactly as it arrived.
						if (kind == MetricKind.PageStorytellersByCountry || kind == MetricKind.PageImpressionsByCountryUnique || kind == MetricKind.PagePlacesCheckinsByCountry || kind == MetricKind.PageFansCountry)
						{
							column.ColumnName = column.ColumnName.ToUpper();
						}

						column.Description = "Insight column for " + column.ColumnName + ".";
						// The value from this row alone decides the column type. Later rows never
						// change it, because repeated names are skipped above.
						string value = row.GetValue(valueNames[nameIndex]);
						// Type inference tries integer first. A throw from ParseInteger is caught
						// and only means "not an integer", so the default of "string" survives and
						// double is tried next.
						try
						{
							Strings.ParseInteger(value);
							column.DataType = "integer";
						}
						catch (Exception)
						{
						}

						// The double test runs only when the integer test failed, so a value both
						// parsers accept stays "integer".
						if (!column.DataType.Equals("integer"))
						{
							try
							{
								// double.Parse reads the value under the current culture and
								// throws on null or unparsable text. Either case leaves the type
								// as "string": a value such as "n/a" yields a string column.
								double.Parse(value);
								column.DataType = "double";
							}
							catch (Exception)
							{
							}
						}

						// The column and its raw field name are recorded together, which keeps the
						// duplicate check above in step with the column list.
						columns.Add(column);
						seenNames.Add(valueNames[nameIndex]);
					}
				}
				else if (row.GetValueCount("value") == 1 && !Strings.IsNullOrEmpty(row.GetValue("value")) && seenNames.Count == 0)
				{
					// Reached only for a row with no value fields at all, exactly one non-empty
					// "value" field, and no columns collected yet. The metric then becomes a
					// single column named Value.
					InsightColumn column = default(InsightColumn);
					column.ColumnName = "Value";
					column.Description = "Insight column for the return value.";
					string value = row.GetValue("value");
					// A numeric value becomes "integer" when ParseInteger accepts it and "double"
					// when it throws. A non-numeric value leaves DataType null, which the string
					// concatenation below writes as an empty xs:type.
					if (Strings.IsNumeric(value))
					{
						try
						{
							Strings.ParseInteger(value);
							column.DataType = "integer";
						}
						catch (Exception)
						{
							column.DataType = "double";
						}
					}

					columns.Add(column);
					seenNames.Add(column.ColumnName);
					// Scanning stops at the first such row, so this column is added at most once
					// and later rows are not examined.
					break;
				}
			}

			// The schema text is built from here on. Inputs and descriptions are inserted by plain
			// string concatenation, exactly as received.
			TextBuilder bb = new TextBuilder();
			bb.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\">\r\n\r\n");
			// At this point insightName holds the uppercase form, so the title reads like
			// "PAGE_FANS". A period is always appended to the description.
			bb.Append("  <api:info title=\"" + insightName + "\" description=\"" + description + ".\">\r\n\r\n");
			// RowNumber, the key, and EndTime are emitted before the inferred columns in every
			// schema, regardless of what the sample returned.
			bb.Append("    <attr name=\"RowNumber\"     xs:type=\"int\"    readonly=\"true\" key=\"true\"      description=\"The row number of the result.\"/>\r\n");
			bb.Append("    <attr name=\"EndTime\" xs:type=\"datetime\" readonly=\"true\" required=\"true\" description=\"The most recent date this insight data is relevant for.\"/>\r\n");
			// One attr element per inferred column, in discovery order. All of them are marked
			// readonly and not required.
			for (int columnIndex = 0; columnIndex < columns.Count; columnIndex++)
			{
				InsightColumn column = columns.Get(columnIndex);
				bb.Append("    <attr name=\"" + column.ColumnName + "\" xs:type=\"" + column.DataType + "\" readonly=\"true\" required=\"false\" description=\"" + column.Description + "\"/>\r\n");
			}

			// The Target used for the sample becomes the input's default value.
			bb.Append("\r\n    <input name=\"Target\" description=\"The target of the insight. This must always be specified.\" default=\"" + target + "\"/>\r\n");
			// The default period is the first entry, and the full comma-separated list is offered
			// as the allowed values. For example, default "day" with values "day,week,days_28",
			// whereas the sample request used "days_28".
			bb.Append("    <input name=\"Period\" description=\"The period for the insight. This must always be specified.\" default=\"" + periodList[0] + "\" values=\"" + periods + "\"/>\r\n");
			bb.Append("    <input name=\"FromDateTime\" description=\"The earliest time for insight data to have been collected.\"/>\r\n");
			bb.Append("    <input name=\"ToDateTime\" description=\"The latest time for insight data to have been collected.\"/>\r\n");
			bb.Append("  </api:info>\r\n\r\n\r\n");
			bb.Append("<api:script method='GET'>\r\n");
			// Converts the name back to lowercase, so the generated script sets the same
			// insightname that was sent in the sample request, for example "page_fans".
			bb.Append("  <api:set attr=\"insightname\" value=\"" + insightName.ToLower() + "\"/>\r\n");
			// At query time the generated script refuses to run without a Target and throws code
			// 500 instead.
			bb.Append("  <api:notexists attr=\"Target\">\r\n");
			bb.Append("    <api:throw code=\"500\" desc=\"A target must be specified to retrieve insights!\"/>\r\n");
			bb.Append("  </api:notexists>\r\n");
			// The missing date inputs are filled relative to today: FromDateTime defaults to 30
			// days before today and ToDateTime defaults to today.
			bb.Append("  <api:set attr=\"today\" value=\"[ nothing | def() | todate ]\"/>\r\n");
			bb.Append("  <api:notexists attr=\"FromDateTime\">\r\n");
			bb.Append("    <api:set attr=\"_input.FromDateTime\" value=\"[today | dateadd(Day, -30)]\"/>\r\n");
			bb.Append("  </api:notexists>\r\n");
			bb.Append("  <api:notexists attr=\"ToDateTime\">\r\n");
			bb.Append("    <api:set attr=\"_input.ToDateTime\" value=\"[today]\"/>\r\n");
			bb.Append("  </api:notexists>\r\n");
			// The script delegates retrieval to the named operation and pushes each of its results
			// as an output row.
			bb.Append("  <api:call op=\"facebookadoRetrieveInsights\">\r\n");
			bb.Append("    <api:push/>\r\n");
			bb.Append("  </api:call>\r\n");
			// Closes the inner GET script first and then the outer script element. These two
			// closing tags must stay in this order to match the two openings above.
			bb.Append("\n</api:script>\r\n\r\n\r\n");
			bb.Append("</api:script>");
			return bb.ToString();
		}

		/// <summary>
		/// Writes the schema to "&lt;Location&gt;/&lt;INSIGHTNAME&gt;.rsd" and reports the path.
		/// Before writing, it rejects any name that would resolve outside the Location folder.
		/// </summary>
		private void SaveSchema(string schema, IRequestContext context)
		{
			// Taken from the raw input and uppercased, so the file name matches the schema title.
			// For example, "page_fans" is saved as "PAGE_FANS.rsd".
			string name = context.GetInput("InsightName").ToUpper();
			string path = Connection.GetLocation();
			// The trailing separator makes the containment check compare against the folder
			// boundary. Without it, a base of "C:\schemas" would also match "C:\schemas2\X.rsd".
			if (!path.EndsWith(ContentLengthParser.GetDirectorySeparator()))
			{
				path += ContentLengthParser.GetDirectorySeparator();
			}

			// The resolved folder is taken before the name is appended, so it serves as the fixed
			// reference for the check below.
			string baseFullPath = Path.GetFullPath(path);
			path = path + name + ".rsd";
			// Path.GetFullPath resolves any ".." parts in the name. For example, a name of "..\x"
			// gives "C:\schemas\..\X.rsd", which resolves to "C:\X.rsd". That path does not start
			// with "C:\schemas\", so the method throws and writes nothing.
			if (!Path.GetFullPath(path).StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase))
			{
				throw MessageLocalizer.CreateException("CreateInsightSchemaException", "The insight name must not refer to a location outside the folder given by the Location connection string property.", new object[0]);
			}

			// The file is written only after the containment check has passed.
			Strings.WriteFile(context, schema, path, false);
			// Only result and schemafile are set here, and they are set only after the write
			// returns without throwing.
			context.SetOutput("result", "success");
			context.SetOutput("schemafile", path);
			// The message title uses the bare file name, while its text carries the full path as
			// written.
			context.AddMessage("Schema: " + name + ".rsd", "The schema " + path + " was created.");
		}

		/// <summary>
		/// Maps an insight name to its MetricKind regardless of the letter case the caller used.
		/// For example, "page_fans" becomes PageFans. Calling ToUpper on a null name throws
		/// NullReferenceException.
		/// </summary>
		public static MetricKind ParseMetricKind(string name)
		{
			name = name.ToUpper();
			switch (name)
			{
				case "PAGE_CONSUMPTIONS": return MetricKind.PageConsumptions;
				case "PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE": return MetricKind.PageConsumptionsByConsumptionType;
				case "PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE_UNIQUE": return MetricKind.PageConsumptionsByConsumptionTypeUnique;
				case "PAGE_CONSUMPTIONS_UNIQUE": return MetricKind.PageConsumptionsUnique;
				case "PAGE_ENGAGED_USERS": return MetricKind.PageEngagedUsers;
				case "PAGE_FAN_ADDS": return MetricKind.PageFanAdds;
				case "PAGE_FAN_ADDS_UNIQUE": return MetricKind.PageFanAddsUnique;
				case "PAGE_FAN_REMOVES": return MetricKind.PageFanRemoves;
				case "PAGE_FAN_REMOVES_UNIQUE": return MetricKind.PageFanRemovesUnique;
				case "PAGE_FANS": return MetricKind.PageFans;
				case "PAGE_FANS_BY_LIKE_SOURCE": return MetricKind.PageFansByLikeSource;
				case "PAGE_FANS_BY_LIKE_SOURCE_UNIQUE": return MetricKind.PageFansByLikeSourceUnique;
				case "PAGE_FANS_BY_UNLIKE_SOURCE_UNIQUE": return MetricKind.PageFansByUnlikeSourceUnique;
				case "PAGE_FANS_CITY": return MetricKind.PageFansCity;
				case "PAGE_FANS_COUNTRY": return MetricKind.PageFansCountry;
				case "PAGE_FANS_GENDER_AGE": return MetricKind.PageFansGenderAge;
				case "PAGE_FANS_LOCALE": return MetricKind.PageFansLocale;
				case "PAGE_FANS_ONLINE": return MetricKind.PageFansOnline;
				case "PAGE_FANS_ONLINE_PER_DAY": return MetricKind.PageFansOnlinePerDay;
				case "PAGE_IMPRESSIONS": return MetricKind.PageImpressions;
				case "PAGE_IMPRESSIONS_BY_AGE_GENDER_UNIQUE": return MetricKind.PageImpressionsByAgeGenderUnique;
				case "PAGE_IMPRESSIONS_BY_CITY_UNIQUE": return MetricKind.PageImpressionsByCityUnique;
				case "PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE": return MetricKind.PageImpressionsByCountryUnique;
				case "PAGE_IMPRESSIONS_BY_LOCALE_UNIQUE": return MetricKind.PageImpressionsByLocaleUnique;
				case "PAGE_IMPRESSIONS_BY_PAID_NON_PAID": return MetricKind.PageImpressionsByPaidNonPaid;
				case "PAGE_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE": return MetricKind.PageImpressionsByPaidNonPaidUnique;
				case "PAGE_IMPRESSIONS_BY_STORY_TYPE": return MetricKind.PageImpressionsByStoryType;
				case "PAGE_IMPRESSIONS_BY_STORY_TYPE_UNIQUE": return MetricKind.PageImpressionsByStoryTypeUnique;
				case "PAGE_IMPRESSIONS_FREQUENCY_DISTRIBUTION": return MetricKind.PageImpressionsFrequencyDistribution;
				case "PAGE_IMPRESSIONS_ORGANIC": return MetricKind.PageImpressionsOrganic;
				case "PAGE_IMPRESSIONS_ORGANIC_UNIQUE": return MetricKind.PageImpressionsOrganicUnique;
				case "PAGE_IMPRESSIONS_PAID": return MetricKind.PageImpressionsPaid;
				case "PAGE_IMPRESSIONS_PAID_UNIQUE": return MetricKind.PageImpressionsPaidUnique;
				case "PAGE_IMPRESSIONS_UNIQUE": return MetricKind.PageImpressionsUnique;
				case "PAGE_IMPRESSIONS_VIRAL": return MetricKind.PageImpressionsViral;
				case "PAGE_IMPRESSIONS_VIRAL_FREQUENCY_DISTRIBUTION": return MetricKind.PageImpressionsViralFrequencyDistribution;
				case "PAGE_IMPRESSIONS_VIRAL_UNIQUE": return MetricKind.PageImpressionsViralUnique;
				case "PAGE_NEGATIVE_FEEDBACK": return MetricKind.PageNegativeFeedback;
				case "PAGE_NEGATIVE_FEEDBACK_BY_TYPE": return MetricKind.PageNegativeFeedbackByType;
				case "PAGE_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE": return MetricKind.PageNegativeFeedbackByTypeUnique;
				case "PAGE_NEGATIVE_FEEDBACK_UNIQUE": return MetricKind.PageNegativeFeedbackUnique;
				case "PAGE_PLACES_CHECKIN_MOBILE": return MetricKind.PagePlacesCheckinMobile;
				case "PAGE_PLACES_CHECKIN_MOBILE_UNIQUE": return MetricKind.PagePlacesCheckinMobileUnique;
				case "PAGE_PLACES_CHECKIN_TOTAL": return MetricKind.PagePlacesCheckinTotal;
				case "PAGE_PLACES_CHECKIN_TOTAL_UNIQUE": return MetricKind.PagePlacesCheckinTotalUnique;
				case "PAGE_PLACES_CHECKINS_BY_AGE_GENDER": return MetricKind.PagePlacesCheckinsByAgeGender;
				case "PAGE_PLACES_CHECKINS_BY_COUNTRY": return MetricKind.PagePlacesCheckinsByCountry;
				case "PAGE_PLACES_CHECKINS_BY_LOCALE": return MetricKind.PagePlacesCheckinsByLocale;
				case "PAGE_POSITIVE_FEEDBACK_BY_TYPE": return MetricKind.PagePositiveFeedbackByType;
				case "PAGE_POSITIVE_FEEDBACK_BY_TYPE_UNIQUE": return MetricKind.PagePositiveFeedbackByTypeUnique;
				case "PAGE_POSTS_IMPRESSIONS": return MetricKind.PagePostsImpressions;
				case "PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID": return MetricKind.PagePostsImpressionsByPaidNonPaid;
				case "PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE": return MetricKind.PagePostsImpressionsByPaidNonPaidUnique;
				case "PAGE_POSTS_IMPRESSIONS_FREQUENCY_DISTRIBUTION": return MetricKind.PagePostsImpressionsFrequencyDistribution;
				case "PAGE_POSTS_IMPRESSIONS_ORGANIC": return MetricKind.PagePostsImpressionsOrganic;
				case "PAGE_POSTS_IMPRESSIONS_ORGANIC_UNIQUE": return MetricKind.PagePostsImpressionsOrganicUnique;
				case "PAGE_POSTS_IMPRESSIONS_PAID": return MetricKind.PagePostsImpressionsPaid;
				case "PAGE_POSTS_IMPRESSIONS_PAID_UNIQUE": return MetricKind.PagePostsImpressionsPaidUnique;
				case "PAGE_POSTS_IMPRESSIONS_UNIQUE": return MetricKind.PagePostsImpressionsUnique;
				case "PAGE_POSTS_IMPRESSIONS_VIRAL": return MetricKind.PagePostsImpressionsViral;
				case "PAGE_POSTS_IMPRESSIONS_VIRAL_UNIQUE": return MetricKind.PagePostsImpressionsViralUnique;
				case "PAGE_STORIES": return MetricKind.PageStories;
				case "PAGE_STORIES_BY_STORY_TYPE": return MetricKind.PageStoriesByStoryType;
				case "PAGE_STORYTELLERS": return MetricKind.PageStorytellers;
				case "PAGE_STORYTELLERS_BY_AGE_GENDER": return MetricKind.PageStorytellersByAgeGender;
				case "PAGE_STORYTELLERS_BY_CITY": return MetricKind.PageStorytellersByCity;
				case "PAGE_STORYTELLERS_BY_COUNTRY": return MetricKind.PageStorytellersByCountry;
				case "PAGE_STORYTELLERS_BY_LOCALE": return MetricKind.PageStorytellersByLocale;
				case "PAGE_STORYTELLERS_BY_STORY_TYPE": return MetricKind.PageStorytellersByStoryType;
				case "PAGE_TAB_VIEWS_LOGIN_TOP": return MetricKind.PageTabViewsLoginTop;
				case "PAGE_TAB_VIEWS_LOGIN_TOP_UNIQUE": return MetricKind.PageTabViewsLoginTopUnique;
				case "PAGE_TAB_VIEWS_LOGOUT_TOP": return MetricKind.PageTabViewsLogoutTop;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S": return MetricKind.PageVideoCompleteViews30s;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_AUTOPLAYED": return MetricKind.PageVideoCompleteViews30sAutoplayed;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_CLICK_TO_PLAY": return MetricKind.PageVideoCompleteViews30sClickToPlay;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_ORGANIC": return MetricKind.PageVideoCompleteViews30sOrganic;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_PAID": return MetricKind.PageVideoCompleteViews30sPaid;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_REPEAT_VIEWS": return MetricKind.PageVideoCompleteViews30sRepeatViews;
				case "PAGE_VIDEO_COMPLETE_VIEWS_30S_UNIQUE": return MetricKind.PageVideoCompleteViews30sUnique;
				case "PAGE_VIDEO_REPEAT_VIEWS": return MetricKind.PageVideoRepeatViews;
				case "PAGE_VIDEO_VIEW_TIME": return MetricKind.PageVideoViewTime;
				case "PAGE_VIDEO_VIEWS": return MetricKind.PageVideoViews;
				case "PAGE_VIDEO_VIEWS_AUTOPLAYED": return MetricKind.PageVideoViewsAutoplayed;
				case "PAGE_VIDEO_VIEWS_CLICK_TO_PLAY": return MetricKind.PageVideoViewsClickToPlay;
				case "PAGE_VIDEO_VIEWS_ORGANIC": return MetricKind.PageVideoViewsOrganic;
				case "PAGE_VIDEO_VIEWS_PAID": return MetricKind.PageVideoViewsPaid;
				case "PAGE_VIDEO_VIEWS_UNIQUE": return MetricKind.PageVideoViewsUnique;
				case "PAGE_VIEWS": return MetricKind.PageViews;
				case "PAGE_VIEWS_EXTERNAL_REFERRALS": return MetricKind.PageViewsExternalReferrals;
				case "PAGE_VIEWS_LOGIN": return MetricKind.PageViewsLogin;
				case "PAGE_VIEWS_LOGIN_UNIQUE": return MetricKind.PageViewsLoginUnique;
				case "PAGE_VIEWS_LOGOUT": return MetricKind.PageViewsLogout;
				case "PAGE_VIEWS_UNIQUE": return MetricKind.PageViewsUnique;
				case "POST_CONSUMPTIONS": return MetricKind.PostConsumptions;
				case "POST_CONSUMPTIONS_BY_TYPE": return MetricKind.PostConsumptionsByType;
				case "POST_CONSUMPTIONS_BY_TYPE_UNIQUE": return MetricKind.PostConsumptionsByTypeUnique;
				case "POST_CONSUMPTIONS_UNIQUE": return MetricKind.PostConsumptionsUnique;
				case "POST_ENGAGED_USERS": return MetricKind.PostEngagedUsers;
				case "POST_IMPRESSIONS": return MetricKind.PostImpressions;
				case "POST_IMPRESSIONS_BY_PAID_NON_PAID": return MetricKind.PostImpressionsByPaidNonPaid;
				case "POST_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE": return MetricKind.PostImpressionsByPaidNonPaidUnique;
				case "POST_IMPRESSIONS_BY_STORY_TYPE": return MetricKind.PostImpressionsByStoryType;
				case "POST_IMPRESSIONS_BY_STORY_TYPE_UNIQUE": return MetricKind.PostImpressionsByStoryTypeUnique;
				case "POST_IMPRESSIONS_FAN": return MetricKind.PostImpressionsFan;
				case "POST_IMPRESSIONS_FAN_PAID": return MetricKind.PostImpressionsFanPaid;
				case "POST_IMPRESSIONS_FAN_PAID_UNIQUE": return MetricKind.PostImpressionsFanPaidUnique;
				case "POST_IMPRESSIONS_FAN_UNIQUE": return MetricKind.PostImpressionsFanUnique;
				case "POST_IMPRESSIONS_ORGANIC": return MetricKind.PostImpressionsOrganic;
				case "POST_IMPRESSIONS_ORGANIC_UNIQUE": return MetricKind.PostImpressionsOrganicUnique;
				case "POST_IMPRESSIONS_PAID": return MetricKind.PostImpressionsPaid;
				case "POST_IMPRESSIONS_PAID_UNIQUE": return MetricKind.PostImpressionsPaidUnique;
				case "POST_IMPRESSIONS_UNIQUE": return MetricKind.PostImpressionsUnique;
				case "POST_IMPRESSIONS_VIRAL": return MetricKind.PostImpressionsViral;
				case "POST_IMPRESSIONS_VIRAL_UNIQUE": return MetricKind.PostImpressionsViralUnique;
				case "POST_NEGATIVE_FEEDBACK": return MetricKind.PostNegativeFeedback;
				case "POST_NEGATIVE_FEEDBACK_BY_TYPE": return MetricKind.PostNegativeFeedbackByType;
				case "POST_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE": return MetricKind.PostNegativeFeedbackByTypeUnique;
				case "POST_NEGATIVE_FEEDBACK_UNIQUE": return MetricKind.PostNegativeFeedbackUnique;
				case "POST_STORIES": return MetricKind.PostStories;
				case "POST_STORIES_BY_ACTION_TYPE": return MetricKind.PostStoriesByActionType;
				case "POST_STORYTELLERS": return MetricKind.PostStorytellers;
				case "POST_STORYTELLERS_BY_ACTION_TYPE": return MetricKind.PostStorytellersByActionType;
				case "POST_VIDEO_AVG_TIME_WATCHED": return MetricKind.PostVideoAvgTimeWatched;
				case "POST_VIDEO_COMPLETE_VIEWS_ORGANIC": return MetricKind.PostVideoCompleteViewsOrganic;
				case "POST_VIDEO_COMPLETE_VIEWS_ORGANIC_UNIQUE": return MetricKind.PostVideoCompleteViewsOrganicUnique;
				case "POST_VIDEO_COMPLETE_VIEWS_PAID": return MetricKind.PostVideoCompleteViewsPaid;
				case "POST_VIDEO_COMPLETE_VIEWS_PAID_UNIQUE": return MetricKind.PostVideoCompleteViewsPaidUnique;
				case "POST_VIDEO_RETENTION_GRAPH": return MetricKind.PostVideoRetentionGraph;
				case "POST_VIDEO_RETENTION_GRAPH_AUTOPLAYED": return MetricKind.PostVideoRetentionGraphAutoplayed;
				case "POST_VIDEO_RETENTION_GRAPH_CLICKED_TO_PLAY": return MetricKind.PostVideoRetentionGraphClickedToPlay;
				case "POST_VIDEO_VIEW_TIME_BY_AGE_BUCKET_AND_GENDER": return MetricKind.PostVideoViewTimeByAgeBucketAndGender;
				case "POST_VIDEO_VIEW_TIME_BY_COUNTRY_ID": return MetricKind.PostVideoViewTimeByCountryId;
				case "POST_VIDEO_VIEW_TIME_BY_DISTRIBUTION_TYPE": return MetricKind.PostVideoViewTimeByDistributionType;
				case "POST_VIDEO_VIEW_TIME_BY_REGION_ID": return MetricKind.PostVideoViewTimeByRegionId;
				case "POST_VIDEO_VIEWS_BY_DISTRIBUTION_TYPE": return MetricKind.PostVideoViewsByDistributionType;
				case "POST_VIDEO_VIEWS_ORGANIC": return MetricKind.PostVideoViewsOrganic;
				case "POST_VIDEO_VIEWS_ORGANIC_UNIQUE": return MetricKind.PostVideoViewsOrganicUnique;
				case "POST_VIDEO_VIEWS_PAID": return MetricKind.PostVideoViewsPaid;
				case "POST_VIDEO_VIEWS_PAID_UNIQUE": return MetricKind.PostVideoViewsPaidUnique;
			}

			// Any name not listed above, including an empty string, maps to PageConsumptions
			// instead of failing.
			return MetricKind.PageConsumptions;
		}

		/// <summary>
		/// Returns the comma-separated periods allowed for a metric. BuildSchema uses the first
		/// entry as the schema's default and the last entry for the sample request. Kinds not
		/// listed in any group return an empty string.
		/// </summary>
		public static string GetPeriodValues(MetricKind kind)
		{
			string periods = "";
			switch (kind)
			{
				case MetricKind.PageConsumptions:
				case MetricKind.PageConsumptionsByConsumptionType:
				case MetricKind.PageConsumptionsByConsumptionTypeUnique:
				case MetricKind.PageConsumptionsUnique:
				case MetricKind.PageEngagedUsers:
				case MetricKind.PageImpressions:
				case MetricKind.PageImpressionsByAgeGenderUnique:
				case MetricKind.PageImpressionsByCityUnique:
				case MetricKind.PageImpressionsByCountryUnique:
				case MetricKind.PageImpressionsByLocaleUnique:
				case MetricKind.PageImpressionsByPaidNonPaid:
				case MetricKind.PageImpressionsByPaidNonPaidUnique:
				case MetricKind.PageImpressionsByStoryType:
				case MetricKind.PageImpressionsByStoryTypeUnique:
				case MetricKind.PageImpressionsFrequencyDistribution:
				case MetricKind.PageImpressionsOrganic:
				case MetricKind.PageImpressionsOrganicUnique:
				case MetricKind.PageImpressionsPaid:
				case MetricKind.PageImpressionsPaidUnique:
				case MetricKind.PageImpressionsUnique:
				case MetricKind.PageImpressionsViral:
				case MetricKind.PageImpressionsViralFrequencyDistribution:
				case MetricKind.PageImpressionsViralUnique:
				case MetricKind.PageNegativeFeedback:
				case MetricKind.PageNegativeFeedbackByType:
				case MetricKind.PageNegativeFeedbackByTypeUnique:
				case MetricKind.PageNegativeFeedbackUnique:
				case MetricKind.PagePlacesCheckinMobile:
				case MetricKind.PagePlacesCheckinMobileUnique:
				case MetricKind.PagePlacesCheckinTotal:
				case MetricKind.PagePlacesCheckinTotalUnique:
				case MetricKind.PagePositiveFeedbackByType:
				case MetricKind.PagePositiveFeedbackByTypeUnique:
				case MetricKind.PagePostsImpressions:
				case MetricKind.PagePostsImpressionsByPaidNonPaid:
				case MetricKind.PagePostsImpressionsByPaidNonPaidUnique:
				case MetricKind.PagePostsImpressionsFrequencyDistribution:
				case MetricKind.PagePostsImpressionsOrganic:
				case MetricKind.PagePostsImpressionsOrganicUnique:
				case MetricKind.PagePostsImpressionsPaid:
				case MetricKind.PagePostsImpressionsPaidUnique:
				case MetricKind.PagePostsImpressionsUnique:
				case MetricKind.PagePostsImpressionsViral:
				case MetricKind.PagePostsImpressionsViralUnique:
				case MetricKind.PageStories:
				case MetricKind.PageStoriesByStoryType:
				case MetricKind.PageStorytellers:
				case MetricKind.PageStorytellersByAgeGender:
				case MetricKind.PageStorytellersByCity:
				case MetricKind.PageStorytellersByCountry:
				case MetricKind.PageStorytellersByLocale:
				case MetricKind.PageStorytellersByStoryType:
				case MetricKind.PageVideoCompleteViews30s:
				case MetricKind.PageVideoCompleteViews30sAutoplayed:
				case MetricKind.PageVideoCompleteViews30sClickToPlay:
				case MetricKind.PageVideoCompleteViews30sOrganic:
				case MetricKind.PageVideoCompleteViews30sPaid:
				case MetricKind.PageVideoCompleteViews30sRepeatViews:
				case MetricKind.PageVideoCompleteViews30sUnique:
				case MetricKind.PageVideoRepeatViews:
				case MetricKind.PageVideoViewTime:
				case MetricKind.PageVideoViews:
				case MetricKind.PageVideoViewsAutoplayed:
				case MetricKind.PageVideoViewsClickToPlay:
				case MetricKind.PageVideoViewsOrganic:
				case MetricKind.PageVideoViewsPaid:
				case MetricKind.PageVideoViewsUnique:
					// Three periods: the schema defaults to "day", and the sample fetch uses
					// "days_28".
					periods = "day,week,days_28";
					break;

				case MetricKind.PostConsumptions:
				case MetricKind.PostConsumptionsByType:
				case MetricKind.PostConsumptionsByTypeUnique:
				case MetricKind.PostConsumptionsUnique:
				case MetricKind.PostEngagedUsers:
				case MetricKind.PostImpressions:
				case MetricKind.PostImpressionsByPaidNonPaid:
				case MetricKind.PostImpressionsByPaidNonPaidUnique:
				case MetricKind.PostImpressionsByStoryType:
				case MetricKind.PostImpressionsByStoryTypeUnique:
				case MetricKind.PostImpressionsFan:
				case MetricKind.PostImpressionsFanPaid:
				case MetricKind.PostImpressionsFanPaidUnique:
				case MetricKind.PostImpressionsFanUnique:
				case MetricKind.PostImpressionsOrganic:
				case MetricKind.PostImpressionsOrganicUnique:
				case MetricKind.PostImpressionsPaid:
				case MetricKind.PostImpressionsPaidUnique:
				case MetricKind.PostImpressionsUnique:
				case MetricKind.PostImpressionsViral:
				case MetricKind.PostImpressionsViralUnique:
				case MetricKind.PostNegativeFeedback:
				case MetricKind.PostNegativeFeedbackByType:
				case MetricKind.PostNegativeFeedbackByTypeUnique:
				case MetricKind.PostNegativeFeedbackUnique:
				case MetricKind.PostStories:
				case MetricKind.PostStoriesByActionType:
				case MetricKind.PostStorytellers:
				case MetricKind.PostStorytellersByActionType:
				case MetricKind.PostVideoAvgTimeWatched:
				case MetricKind.PostVideoCompleteViewsOrganic:
				case MetricKind.PostVideoCompleteViewsOrganicUnique:
				case MetricKind.PostVideoCompleteViewsPaid:
				case MetricKind.PostVideoCompleteViewsPaidUnique:
				case MetricKind.PostVideoRetentionGraph:
				case MetricKind.PostVideoRetentionGraphAutoplayed:
				case MetricKind.PostVideoRetentionGraphClickedToPlay:
				case MetricKind.PostVideoViewTimeByAgeBucketAndGender:
				case MetricKind.PostVideoViewTimeByCountryId:
				case MetricKind.PostVideoViewTimeByDistributionType:
				case MetricKind.PostVideoViewTimeByRegionId:
				case MetricKind.PostVideoViewsByDistributionType:
				case MetricKind.PostVideoViewsOrganic:
				case MetricKind.PostVideoViewsOrganicUnique:
				case MetricKind.PostVideoViewsPaid:
				case MetricKind.PostVideoViewsPaidUnique:
					// A single period, so the default and the sample both use "lifetime".
					periods = "lifetime";
					break;

				case MetricKind.PageFanAdds:
				case MetricKind.PageFanAddsUnique:
				case MetricKind.PageFanRemoves:
				case MetricKind.PageFanRemovesUnique:
				case MetricKind.PageFans:
				case MetricKind.PageFansByLikeSource:
				case MetricKind.PageFansByLikeSourceUnique:
				case MetricKind.PageFansByUnlikeSourceUnique:
				case MetricKind.PageFansCity:
				case MetricKind.PageFansCountry:
				case MetricKind.PageFansGenderAge:
				case MetricKind.PageFansLocale:
				case MetricKind.PageFansOnline:
				case MetricKind.PageFansOnlinePerDay:
				case MetricKind.PagePlacesCheckinsByAgeGender:
				case MetricKind.PagePlacesCheckinsByCountry:
				case MetricKind.PagePlacesCheckinsByLocale:
				case MetricKind.PageTabViewsLoginTop:
				case MetricKind.PageTabViewsLoginTopUnique:
				case MetricKind.PageTabViewsLogoutTop:
				case MetricKind.PageViews:
				case MetricKind.PageViewsExternalReferrals:
				case MetricKind.PageViewsLogin:
				case MetricKind.PageViewsLoginUnique:
				case MetricKind.PageViewsLogout:
				case MetricKind.PageViewsUnique:
					// A single period, so the default and the sample both use "day".
					periods = "day";
					break;
			}

			return periods;
		}
	}
}

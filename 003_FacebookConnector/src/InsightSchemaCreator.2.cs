/*
 * Builds and saves a schema file for one insight metric, using a live query to discover that
 * metric's columns. CreateSchema calls Start, checks that the connection has an access token and a
 * Location, then calls BuildSchema and then WriteSchema. BuildSchema turns the InsightName input
 * into an InsightMetric with ParseMetric and looks up the metric's period list with
 * GetPeriodValues. It queries Request once and makes one typed column per distinct value_* key
 * found in the returned rows. It then emits an info block, its inputs and a GET script that calls
 * facebookadoRetrieveInsights. WriteSchema saves the text as NAME.rsd under Location, but only if
 * the resolved path stays inside that folder.
 */
using System;
using System.IO;

namespace FacebookConnector
{
	/// <summary>
	/// Operation that creates an insight schema. It inherits Start, Connection, QueryParams and
	/// Request from RecordPager, and every instance method here relies on them. The nested
	/// InsightMetric enum and InsightColumn struct are used only by the schema-building code below.
	/// </summary>
	internal class InsightSchemaCreator : RecordPager, IOperation
	{
		/// <summary>
		/// Returns the self-description of this operation as tagged text. It declares five inputs
		/// (InsightName, Target, Description, FromDateTime, ToDateTime) and three outputs (Result,
		/// SchemaFile, Columns). BuildSchema reads the inputs by these same names, so renaming one
		/// here means renaming it there too.
		/// </summary>
		public string GetInfoDescription()
		{
			// The descriptor lines below are passed to Fg one by one, in order, and ToString
			// returns the combined text; the order of the lines is the order they appear in the
			// result.
			StringAppender stringBuilder = new StringAppender();
			stringBuilder.Fg("<mirorel:info                     desc='Creates the schema for the tables specified at the Location connection string property.'>");
			stringBuilder.Fg("<input name='InsightName'     desc='The name of the insight to create a table for.' />");
			stringBuilder.Fg("<input name='Target'          desc='The default target for this insight.' />");
			stringBuilder.Fg("<input name='Description'     desc='An optional description for the insight. This will override the description that comes from the data source.' />");
			// The date inputs are read as raw strings and forwarded unchanged to the query. When
			// they are absent at run time, the generated script fills in defaults (see the
			// mirorel:script part of BuildSchema).
			stringBuilder.Fg("<input name='FromDateTime'     desc='The from date-and-time value. This will override the Periods input and in some insights is required.' />");
			stringBuilder.Fg("<input name='ToDateTime'       desc='The to date-and-time value. This will override the Periods input and in some insights is required.' />");
			stringBuilder.Fg("<output name='Result' \t\t\t   desc='Success or Failure.'/>");
			stringBuilder.Fg("<output name='SchemaFile' \t   desc='The generated schema file.'/>");
			stringBuilder.Fg("<output name='Columns' \t\t   desc='The number of columns found.'/>");
			stringBuilder.Fg("</mirorel:info>");
			return stringBuilder.ToString();
		}

		/// <summary>
		/// Entry point for the operation. Its order is fixed: Start, then the connection check,
		/// then the single remote query inside BuildSchema, then the file write. A failed check
		/// throws before any request is sent or any file is touched.
		/// </summary>
		public void CreateSchema(ActionContext context)
		{
			// Start comes first because every later step reads inherited state: Connection in the
			// validation, QueryParams and Request in BuildSchema, and Connection again in
			// WriteSchema.
			this.Start(context);
			// The inherited Connection is checked here, before BuildSchema spends a remote query
			// on a run that could not save its result anyway.
			this.ValidateConnection(Connection);
			string schema = this.BuildSchema(context);
			this.WriteSchema(schema, context);
		}

		/// <summary>
		/// Throws CreateInsightSchemaException for the first failed requirement, checking the
		/// access token before Location. It returns nothing and changes no state. Both values are
		/// tested with StringHelper.Df, the same test BuildSchema uses on the Description input.
		/// </summary>
		private void ValidateConnection(ColumnInfo connection)
		{
			// The token comes from RequestDefaults.GetAccessToken for this connection, not
			// straight from a connection property, so any default that helper supplies also
			// satisfies the check.
			if (StringHelper.Df(RequestDefaults.GetAccessToken(connection)))
			{
				throw ErrorMessages.CreateError("CreateInsightSchemaException", "The OAuth Access Token must be specified to perform this operation.", new object[0]);
			}
			// Location must pass this check here because WriteSchema later reads it without
			// testing it again and builds the output path from it.
			if (StringHelper.Df(connection.FP("Location")))
			{
				throw ErrorMessages.CreateError("CreateInsightSchemaException", "You must specify the Location connection string property to indicate where the schema file will be saved.", new object[0]);
			}
		}

		/// <summary>
		/// Runs one insight query and returns the full schema text. Columns are inferred from the
		/// rows that come back: each distinct value_* key becomes a typed column. If no such key is
		/// found, a single Value column may be used instead. The returned text holds an info
		/// section with attributes and inputs, followed by a GET script.
		/// </summary>
		private string BuildSchema(ActionContext context)
		{
			// The inputs are fetched with Bm using the names declared in GetInfoDescription. The
			// insight name is lowercased at once because that form is what goes into the query
			// parameters.
			string insightName = context.Bm("InsightName").ToLower();
			string target = context.Bm("Target");
			string description = context.Bm("Description");
			string toDateTime = context.Bm("ToDateTime");
			string fromDateTime = context.Bm("FromDateTime");
			// The lowercased name is passed to QueryParams.Fc before insightName is uppercased on
			// the next line. From then on, the uppercase form is used for the metric lookup and
			// for the schema title.
			QueryParams.Fc("InsightName", insightName);
			insightName = insightName.ToUpper();
			// Names that ParseMetric does not recognise fall back to PAGE_STORIES, so an unknown
			// insight still gets PAGE_STORIES periods and the four-country rule below does not
			// apply to it.
			InsightMetric metric = ParseMetric(insightName);
			// periods is a comma-separated list of allowed values. It is split with
			// StringHelper.DO on ","; the last entry is used for the discovery query and the first
			// entry becomes the schema default. Example: PAGE_IMPRESSIONS gives
			// "day,week,days_28", so the query uses days_28 while the generated Period input
			// defaults to day and lists all three values.
			string periods = GetPeriodValues(metric);
			string[] periodList = StringHelper.DO(periods, ",");
			QueryParams.Fc("Period", periodList[periodList.Length - 1]);
			QueryParams.Fc("Target", target);
			QueryParams.Fc("Fromdatetime", fromDateTime);
			QueryParams.Fc("ToDateTime", toDateTime);
			// The one remote call in this operation: Request is cast to IDataSource and Bg is
			// called with a new InsightSearch and the QueryParams filled just above. Every column
			// in the schema comes from the rows it returns.
			ColumnInfo[] rows = ((IDataSource)Request).Bg(new InsightSearch(), QueryParams);
			// columns holds the column definitions in the order they were discovered. columnNames
			// holds the raw keys (for example with the value_ prefix still present), so duplicate
			// tests compare raw keys, not display names.
			ItemList<InsightColumn> columns = new ItemList<InsightColumn>();
			ItemList<string> columnNames = new ItemList<string>();
			// Rows are visited in order, and each new key is typed from the first row in which it
			// appears. Later rows can add new keys but never change a type already chosen.
			for (int i = 0; i < rows.Length; i++)
			{
				ColumnInfo row = rows[i];
				// The Description input wins if it passes the Df test. Otherwise the row's own
				// description is taken, and the test runs again on each row, so a later row can
				// still supply it.
				if (StringHelper.Df(description))
				{
					description = row.FP("description");
				}
				// StringHelper.Di is applied to the description on every pass. The final text is
				// placed in the info header, and a period is appended there.
				description = StringHelper.Di(description);
				// array holds what FH returns for the pattern value_* on this row. Whether it is
				// empty decides which of the two branches below runs for this row.
				string[] array = row.FH("value_*");
				// When a row has no value_* keys, the else branch may use a single value field
				// instead. It does so only if FY("value") is 1, the value passes the negated Df
				// test, and columnNames.y() is 0.
				if (array.Length != 0)
				{
					for (int j = 0; j < array.Length; j++)
					{
						// Checking the raw key keeps a key that appears in many rows down to one
						// column. Example: rows that each carry value_us yield only one us column.
						if (!columnNames.Contains(array[j]))
						{
							// Each column starts typed as string. Its name is the key with its
							// first six characters removed by Substring(6), so a key value_us
							// becomes us.
							InsightColumn column = new InsightColumn
							{
								DataType = "string",
								Name = array[j].Substring(6)
							};
							// For these four metrics only, the stripped name is uppercased, so
							// value_us becomes US. For every other metric the name keeps the case
							// returned in the row.
							if (metric == InsightMetric.PAGE_STORYTELLERS_BY_COUNTRY || metric == InsightMetric.PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE || metric == InsightMetric.PAGE_PLACES_CHECKINS_BY_COUNTRY || metric == InsightMetric.PAGE_FANS_COUNTRY)
							{
								column.Name = column.Name.ToUpper();
							}
							column.Description = "Insight column for " + column.Name + ".";
							// The type is inferred from this row's value alone. The checks run in
							// order: integer if StringHelper.DX returns without throwing,
							// otherwise double if double.Parse succeeds, otherwise the column
							// stays string.
							string text = row.FP(array[j]);
							// Exceptions serve as the test here: an exception from DX only means
							// "not an integer" and is swallowed so the double check can run next.
							try
							{
								StringHelper.DX(text);
								column.DataType = "integer";
							}
							catch (Exception)
							{
							}
							// The double check is skipped once the value counts as integer, so a
							// value accepted by both checks is recorded as integer.
							if (!column.DataType.Equals("integer"))
							{
								try
								{
									// double.Parse uses the current culture, so whether a value
									// with a decimal separator counts as double depends on the
									// culture settings of the running process.
									double.Parse(text);
									column.DataType = "double";
								}
								catch (Exception)
								{
								}
							}
							// InsightColumn is a struct, so everything set above is final when it
							// is added here, and the raw key is recorded in the same step so the
							// duplicate check works on later rows.
							columns.Add(column);
							columnNames.Add(array[j]);
						}
					}
				}
				else if (row.FY("value") == 1 && !StringHelper.Df(row.FP("value")) && columnNames.y() == 0)
				{
					// The single-value case always produces one column named Value with a fixed
					// description, no matter which metric was requested.
					InsightColumn column = new InsightColumn
					{
						Name = "Value",
						Description = "Insight column for the return value."
					};
					string text = row.FP("value");
					// The value is typed only when StringHelper.DV accepts the text. Then it is
					// integer if DX does not throw, and double otherwise. Unlike the value_*
					// branch, string is never chosen here.
					if (StringHelper.DV(text))
					{
						try
						{
							StringHelper.DX(text);
							column.DataType = "integer";
						}
						catch (Exception)
						{
							column.DataType = "double";
						}
					}
					// The name Value is recorded in columnNames, which keeps the columns list and
					// the name list in step.
					columns.Add(column);
					columnNames.Add(column.Name);
					// The break ends the row loop. Rows after the first one that takes this branch
					// are never looked at, either for more columns or for a description.
					break;
				}
			}
			// From here the schema text is assembled in order: info header, fixed attributes,
			// discovered columns, inputs, then the script. The output follows exactly this order.
			StringAppender stringBuilder = new StringAppender();
			stringBuilder.Fg("");
			// The title uses the uppercased insight name. The description is inserted as is, with
			// a period added after it.
			stringBuilder.Fg("  <mirorel:info title=\"" + insightName + "\" description=\"" + description + ".\">\r\n\r\n");
			// RowNumber (the key) and EndTime (required) are emitted for every schema, whatever
			// the query returned. Discovered columns follow them and are marked optional.
			stringBuilder.Fg("    <attr name=\"RowNumber\"     xs:type=\"int\"    readonly=\"true\" key=\"true\"      description=\"The row number of the result.\"/>\r\n");
			stringBuilder.Fg("    <attr name=\"EndTime\" xs:type=\"datetime\" readonly=\"true\" required=\"true\" description=\"The most recent date this insight data is relevant for.\"/>\r\n");
			// One attr line per discovered column, in discovery order. If no columns were found,
			// the schema holds only RowNumber and EndTime.
			for (int k = 0; k < columns.y(); k++)
			{
				InsightColumn column = columns.s(k);
				stringBuilder.Fg(string.Concat(new string[]
				{
					"    <attr name=\"",
					column.Name,
					"\" xs:type=\"",
					column.DataType,
					"\" readonly=\"true\" required=\"false\" description=\"",
					column.Description,
					"\"/>\r\n"
				}));
			}
			// The Target input given when the schema was created becomes the default value of the
			// schema's Target input.
			stringBuilder.Fg("\r\n    <input name=\"Target\" description=\"The target of the insight. This must always be specified.\" default=\"" + target + "\"/>\r\n");
			// The Period input defaults to the first entry of the period list and allows the whole
			// list. Example: for PAGE_FANS the list is just lifetime, which is both the default
			// and the only value.
			stringBuilder.Fg(string.Concat(new string[]
			{
				"    <input name=\"Period\" description=\"The period for the insight. This must always be specified.\" default=\"",
				periodList[0],
				"\" values=\"",
				periods,
				"\"/>\r\n"
			}));
			stringBuilder.Fg("    <input name=\"FromDateTime\" description=\"The earliest time for insight data to have been collected.\"/>\r\n");
			stringBuilder.Fg("    <input name=\"ToDateTime\" description=\"The latest time for insight data to have been collected.\"/>\r\n");
			stringBuilder.Fg("  </mirorel:info>\r\n\r\n\r\n");
			// The GET script fixes insightname to the lowercased name, the same form placed in
			// QueryParams during discovery.
			stringBuilder.Fg("<mirorel:script method='GET'>\r\n");
			stringBuilder.Fg("  <mirorel:set attr=\"insightname\" value=\"" + insightName.ToLower() + "\"/>\r\n");
			// The generated script throws code 500 when Target is missing at run time, even though
			// the info block gives Target a default.
			stringBuilder.Fg("  <mirorel:notexists attr=\"Target\">\r\n");
			stringBuilder.Fg("    <mirorel:throw code=\"500\" desc=\"A target must be specified to retrieve insights!\"/>\r\n");
			stringBuilder.Fg("  </mirorel:notexists>\r\n");
			// Date defaults are computed at run time, not now. A missing FromDateTime becomes
			// today minus 30 days, and a missing ToDateTime becomes today, so a run with no dates
			// covers the 30 days ending today.
			stringBuilder.Fg("  <mirorel:set attr=\"today\" value=\"[ nothing | def() | todate ]\"/>\r\n");
			stringBuilder.Fg("  <mirorel:notexists attr=\"FromDateTime\">\r\n");
			stringBuilder.Fg("    <mirorel:set attr=\"_input.FromDateTime\" value=\"[today | dateadd(Day, -30)]\"/>\r\n");
			stringBuilder.Fg("  </mirorel:notexists>\r\n");
			stringBuilder.Fg("  <mirorel:notexists attr=\"ToDateTime\">\r\n");
			stringBuilder.Fg("    <mirorel:set attr=\"_input.ToDateTime\" value=\"[today]\"/>\r\n");
			stringBuilder.Fg("  </mirorel:notexists>\r\n");
			// The script passes control to the facebookadoRetrieveInsights operation, with a push
			// inside the call element.
			stringBuilder.Fg("  <mirorel:call op=\"facebookadoRetrieveInsights\">\r\n");
			stringBuilder.Fg("    <mirorel:push/>\r\n");
			stringBuilder.Fg("  </mirorel:call>\r\n");
			stringBuilder.Fg("\n</mirorel:script>\r\n\r\n\r\n");
			stringBuilder.Fg("</mirorel:script>");
			return stringBuilder.ToString();
		}

		/// <summary>
		/// Saves the schema as NAME.rsd inside the folder named by Location and reports the
		/// outcome. The file name comes from the InsightName input uppercased, not from the parsed
		/// metric, so an unknown name still produces a file under its own name.
		/// </summary>
		private void WriteSchema(string schema, ActionContext context)
		{
			string insightName = context.Bm("InsightName").ToUpper();
			string text = Connection.FP("Location");
			// PathHelper.W() is appended only when Location does not already end with it, so the
			// value is never added twice.
			if (!text.EndsWith(PathHelper.W()))
			{
				text += PathHelper.W();
			}
			// folder is the resolved full path of Location and serves as the boundary for the
			// check below.
			string folder = Path.GetFullPath(text);
			// The file path is built from Location, not from the resolved folder, and that is the
			// path written and reported.
			text = text + insightName + ".rsd";
			// The combined path is resolved and compared with the folder, ignoring case. A name
			// containing .. segments that resolves above Location fails this check and throws
			// before anything is written.
			if (!Path.GetFullPath(text).StartsWith(folder, StringComparison.OrdinalIgnoreCase))
			{
				throw ErrorMessages.CreateError("CreateInsightSchemaException", "The insight name must not refer to a location outside the Location folder.", new object[0]);
			}
			// Writing the file is the last step that can fail, and it runs only after the path
			// check has passed.
			StringHelper.t(context, schema, text, false);
			// The keys result and schemafile match the Result and SchemaFile outputs declared in
			// GetInfoDescription. result is set to success only after the write call has returned.
			context.Ba("result", "success");
			context.Ba("schemafile", text);
			// The message names the file by insight name and gives the full path that was written.
			context.Bn("Schema: " + insightName + ".rsd", "The schema " + text + " was created.");
		}

		/// <summary>
		/// Maps an insight name to its InsightMetric by exact comparison after uppercasing, so the
		/// input's case does not matter. Any name that matches no branch returns PAGE_STORIES, the
		/// value preset on the next line.
		/// </summary>
		public static InsightMetric ParseMetric(string name)
		{
			// PAGE_STORIES is the preset result, so unmatched names, including an empty one, end
			// up with it.
			InsightMetric result = InsightMetric.PAGE_STORIES;
			// Uppercasing here makes the method independent of its callers. BuildSchema already
			// passes an uppercase name.
			name = name.ToUpper();
			// Each branch compares against the exact enum member name. A new InsightMetric member
			// needs its own branch here, or it will resolve to PAGE_STORIES.
			if (name.Equals("PAGE_STORIES"))
			{
				result = InsightMetric.PAGE_STORIES;
			}
			else if (name.Equals("PAGE_STORYTELLERS"))
			{
				result = InsightMetric.PAGE_STORYTELLERS;
			}
			else if (name.Equals("PAGE_STORIES_BY_STORY_TYPE"))
			{
				result = InsightMetric.PAGE_STORIES_BY_STORY_TYPE;
			}
			else if (name.Equals("PAGE_STORYTELLERS_BY_STORY_TYPE"))
			{
				result = InsightMetric.PAGE_STORYTELLERS_BY_STORY_TYPE;
			}
			else if (name.Equals("PAGE_STORYTELLERS_BY_AGE_GENDER"))
			{
				result = InsightMetric.PAGE_STORYTELLERS_BY_AGE_GENDER;
			}
			else if (name.Equals("PAGE_STORYTELLERS_BY_CITY"))
			{
				result = InsightMetric.PAGE_STORYTELLERS_BY_CITY;
			}
			else if (name.Equals("PAGE_STORYTELLERS_BY_COUNTRY"))
			{
				result = InsightMetric.PAGE_STORYTELLERS_BY_COUNTRY;
			}
			else if (name.Equals("PAGE_STORYTELLERS_BY_LOCALE"))
			{
				result = InsightMetric.PAGE_STORYTELLERS_BY_LOCALE;
			}
			else if (name.Equals("POST_STORIES"))
			{
				result = InsightMetric.POST_STORIES;
			}
			else if (name.Equals("POST_STORYTELLERS"))
			{
				result = InsightMetric.POST_STORYTELLERS;
			}
			else if (name.Equals("POST_STORIES_BY_ACTION_TYPE"))
			{
				result = InsightMetric.POST_STORIES_BY_ACTION_TYPE;
			}
			else if (name.Equals("POST_STORYTELLERS_BY_ACTION_TYPE"))
			{
				result = InsightMetric.POST_STORYTELLERS_BY_ACTION_TYPE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_PAID"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_PAID;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_PAID_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_PAID_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_ORGANIC"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_ORGANIC;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_ORGANIC_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_ORGANIC_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_VIRAL"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_VIRAL;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_VIRAL_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_VIRAL_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_STORY_TYPE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_STORY_TYPE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_STORY_TYPE_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_STORY_TYPE_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_CITY_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_CITY_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_AGE_GENDER_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_AGE_GENDER_UNIQUE;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_FREQUENCY_DISTRIBUTION"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_FREQUENCY_DISTRIBUTION;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_VIRAL_FREQUENCY_DISTRIBUTION"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_VIRAL_FREQUENCY_DISTRIBUTION;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_PAID_NON_PAID"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_PAID_NON_PAID;
			}
			else if (name.Equals("PAGE_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE"))
			{
				result = InsightMetric.PAGE_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE;
			}
			else if (name.Equals("PAGE_ENGAGED_USERS"))
			{
				result = InsightMetric.PAGE_ENGAGED_USERS;
			}
			else if (name.Equals("PAGE_CONSUMPTIONS"))
			{
				result = InsightMetric.PAGE_CONSUMPTIONS;
			}
			else if (name.Equals("PAGE_CONSUMPTIONS_UNIQUE"))
			{
				result = InsightMetric.PAGE_CONSUMPTIONS_UNIQUE;
			}
			else if (name.Equals("PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE"))
			{
				result = InsightMetric.PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE;
			}
			else if (name.Equals("PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE_UNIQUE"))
			{
				result = InsightMetric.PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE_UNIQUE;
			}
			else if (name.Equals("PAGE_PLACES_CHECKIN_TOTAL"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKIN_TOTAL;
			}
			else if (name.Equals("PAGE_PLACES_CHECKIN_TOTAL_UNIQUE"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKIN_TOTAL_UNIQUE;
			}
			else if (name.Equals("PAGE_PLACES_CHECKIN_MOBILE"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKIN_MOBILE;
			}
			else if (name.Equals("PAGE_PLACES_CHECKIN_MOBILE_UNIQUE"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKIN_MOBILE_UNIQUE;
			}
			else if (name.Equals("PAGE_PLACES_CHECKINS_BY_AGE_GENDER"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKINS_BY_AGE_GENDER;
			}
			else if (name.Equals("PAGE_PLACES_CHECKINS_BY_LOCALE"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKINS_BY_LOCALE;
			}
			else if (name.Equals("PAGE_PLACES_CHECKINS_BY_COUNTRY"))
			{
				result = InsightMetric.PAGE_PLACES_CHECKINS_BY_COUNTRY;
			}
			else if (name.Equals("PAGE_NEGATIVE_FEEDBACK"))
			{
				result = InsightMetric.PAGE_NEGATIVE_FEEDBACK;
			}
			else if (name.Equals("PAGE_NEGATIVE_FEEDBACK_UNIQUE"))
			{
				result = InsightMetric.PAGE_NEGATIVE_FEEDBACK_UNIQUE;
			}
			else if (name.Equals("PAGE_NEGATIVE_FEEDBACK_BY_TYPE"))
			{
				result = InsightMetric.PAGE_NEGATIVE_FEEDBACK_BY_TYPE;
			}
			else if (name.Equals("PAGE_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE"))
			{
				result = InsightMetric.PAGE_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE;
			}
			else if (name.Equals("PAGE_POSITIVE_FEEDBACK_BY_TYPE"))
			{
				result = InsightMetric.PAGE_POSITIVE_FEEDBACK_BY_TYPE;
			}
			else if (name.Equals("PAGE_POSITIVE_FEEDBACK_BY_TYPE_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSITIVE_FEEDBACK_BY_TYPE_UNIQUE;
			}
			else if (name.Equals("PAGE_FANS_ONLINE"))
			{
				result = InsightMetric.PAGE_FANS_ONLINE;
			}
			else if (name.Equals("PAGE_FANS_ONLINE_PER_DAY"))
			{
				result = InsightMetric.PAGE_FANS_ONLINE_PER_DAY;
			}
			else if (name.Equals("PAGE_FANS"))
			{
				result = InsightMetric.PAGE_FANS;
			}
			else if (name.Equals("PAGE_FANS_LOCALE"))
			{
				result = InsightMetric.PAGE_FANS_LOCALE;
			}
			else if (name.Equals("PAGE_FANS_CITY"))
			{
				result = InsightMetric.PAGE_FANS_CITY;
			}
			else if (name.Equals("PAGE_FANS_COUNTRY"))
			{
				result = InsightMetric.PAGE_FANS_COUNTRY;
			}
			else if (name.Equals("PAGE_FANS_GENDER_AGE"))
			{
				result = InsightMetric.PAGE_FANS_GENDER_AGE;
			}
			else if (name.Equals("PAGE_FAN_ADDS"))
			{
				result = InsightMetric.PAGE_FAN_ADDS;
			}
			else if (name.Equals("PAGE_FAN_ADDS_UNIQUE"))
			{
				result = InsightMetric.PAGE_FAN_ADDS_UNIQUE;
			}
			else if (name.Equals("PAGE_FANS_BY_LIKE_SOURCE"))
			{
				result = InsightMetric.PAGE_FANS_BY_LIKE_SOURCE;
			}
			else if (name.Equals("PAGE_FANS_BY_LIKE_SOURCE_UNIQUE"))
			{
				result = InsightMetric.PAGE_FANS_BY_LIKE_SOURCE_UNIQUE;
			}
			else if (name.Equals("PAGE_FAN_REMOVES"))
			{
				result = InsightMetric.PAGE_FAN_REMOVES;
			}
			else if (name.Equals("PAGE_FAN_REMOVES_UNIQUE"))
			{
				result = InsightMetric.PAGE_FAN_REMOVES_UNIQUE;
			}
			else if (name.Equals("PAGE_FANS_BY_UNLIKE_SOURCE_UNIQUE"))
			{
				result = InsightMetric.PAGE_FANS_BY_UNLIKE_SOURCE_UNIQUE;
			}
			else if (name.Equals("PAGE_TAB_VIEWS_LOGIN_TOP_UNIQUE"))
			{
				result = InsightMetric.PAGE_TAB_VIEWS_LOGIN_TOP_UNIQUE;
			}
			else if (name.Equals("PAGE_TAB_VIEWS_LOGIN_TOP"))
			{
				result = InsightMetric.PAGE_TAB_VIEWS_LOGIN_TOP;
			}
			else if (name.Equals("PAGE_TAB_VIEWS_LOGOUT_TOP"))
			{
				result = InsightMetric.PAGE_TAB_VIEWS_LOGOUT_TOP;
			}
			else if (name.Equals("PAGE_VIEWS"))
			{
				result = InsightMetric.PAGE_VIEWS;
			}
			else if (name.Equals("PAGE_VIEWS_UNIQUE"))
			{
				result = InsightMetric.PAGE_VIEWS_UNIQUE;
			}
			else if (name.Equals("PAGE_VIEWS_LOGIN"))
			{
				result = InsightMetric.PAGE_VIEWS_LOGIN;
			}
			else if (name.Equals("PAGE_VIEWS_LOGIN_UNIQUE"))
			{
				result = InsightMetric.PAGE_VIEWS_LOGIN_UNIQUE;
			}
			else if (name.Equals("PAGE_VIEWS_LOGOUT"))
			{
				result = InsightMetric.PAGE_VIEWS_LOGOUT;
			}
			else if (name.Equals("PAGE_VIEWS_EXTERNAL_REFERRALS"))
			{
				result = InsightMetric.PAGE_VIEWS_EXTERNAL_REFERRALS;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_UNIQUE;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_PAID"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_PAID;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_PAID_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_PAID_UNIQUE;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_ORGANIC"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_ORGANIC;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_ORGANIC_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_ORGANIC_UNIQUE;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_VIRAL"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_VIRAL;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_VIRAL_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_VIRAL_UNIQUE;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_FREQUENCY_DISTRIBUTION"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_FREQUENCY_DISTRIBUTION;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID;
			}
			else if (name.Equals("PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE"))
			{
				result = InsightMetric.PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS"))
			{
				result = InsightMetric.POST_IMPRESSIONS;
			}
			else if (name.Equals("POST_IMPRESSIONS_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_PAID"))
			{
				result = InsightMetric.POST_IMPRESSIONS_PAID;
			}
			else if (name.Equals("POST_IMPRESSIONS_PAID_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_PAID_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_FAN"))
			{
				result = InsightMetric.POST_IMPRESSIONS_FAN;
			}
			else if (name.Equals("POST_IMPRESSIONS_FAN_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_FAN_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_FAN_PAID"))
			{
				result = InsightMetric.POST_IMPRESSIONS_FAN_PAID;
			}
			else if (name.Equals("POST_IMPRESSIONS_FAN_PAID_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_FAN_PAID_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_ORGANIC"))
			{
				result = InsightMetric.POST_IMPRESSIONS_ORGANIC;
			}
			else if (name.Equals("POST_IMPRESSIONS_ORGANIC_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_ORGANIC_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_VIRAL"))
			{
				result = InsightMetric.POST_IMPRESSIONS_VIRAL;
			}
			else if (name.Equals("POST_IMPRESSIONS_VIRAL_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_VIRAL_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_BY_STORY_TYPE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_BY_STORY_TYPE;
			}
			else if (name.Equals("POST_IMPRESSIONS_BY_STORY_TYPE_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_BY_STORY_TYPE_UNIQUE;
			}
			else if (name.Equals("POST_IMPRESSIONS_BY_PAID_NON_PAID"))
			{
				result = InsightMetric.POST_IMPRESSIONS_BY_PAID_NON_PAID;
			}
			else if (name.Equals("POST_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE"))
			{
				result = InsightMetric.POST_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE;
			}
			else if (name.Equals("POST_CONSUMPTIONS"))
			{
				result = InsightMetric.POST_CONSUMPTIONS;
			}
			else if (name.Equals("POST_CONSUMPTIONS_UNIQUE"))
			{
				result = InsightMetric.POST_CONSUMPTIONS_UNIQUE;
			}
			else if (name.Equals("POST_CONSUMPTIONS_BY_TYPE"))
			{
				result = InsightMetric.POST_CONSUMPTIONS_BY_TYPE;
			}
			else if (name.Equals("POST_CONSUMPTIONS_BY_TYPE_UNIQUE"))
			{
				result = InsightMetric.POST_CONSUMPTIONS_BY_TYPE_UNIQUE;
			}
			else if (name.Equals("POST_ENGAGED_USERS"))
			{
				result = InsightMetric.POST_ENGAGED_USERS;
			}
			else if (name.Equals("POST_NEGATIVE_FEEDBACK"))
			{
				result = InsightMetric.POST_NEGATIVE_FEEDBACK;
			}
			else if (name.Equals("POST_NEGATIVE_FEEDBACK_UNIQUE"))
			{
				result = InsightMetric.POST_NEGATIVE_FEEDBACK_UNIQUE;
			}
			else if (name.Equals("POST_NEGATIVE_FEEDBACK_BY_TYPE"))
			{
				result = InsightMetric.POST_NEGATIVE_FEEDBACK_BY_TYPE;
			}
			else if (name.Equals("POST_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE"))
			{
				result = InsightMetric.POST_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_AVG_TIME_WATCHED"))
			{
				result = InsightMetric.POST_VIDEO_AVG_TIME_WATCHED;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_ORGANIC"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_ORGANIC;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_ORGANIC_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_ORGANIC_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_PAID"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_PAID_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_LENGTH"))
			{
				result = InsightMetric.POST_VIDEO_LENGTH;
			}
			else if (name.Equals("POST_VIDEO_RETENTION_GRAPH"))
			{
				result = InsightMetric.POST_VIDEO_RETENTION_GRAPH;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_ORGANIC"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_ORGANIC;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_ORGANIC_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_ORGANIC_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_PAID"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_PAID;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_PAID_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_PAID_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_AVG_TIME_WATCHED_BY_AD_ID"))
			{
				result = InsightMetric.POST_VIDEO_AVG_TIME_WATCHED_BY_AD_ID;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID;
			}
			else if (name.Equals("POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID_UNIQUE;
			}
			else if (name.Equals("POST_VIDEO_RETENTION_GRAPH_BY_AD_ID"))
			{
				result = InsightMetric.POST_VIDEO_RETENTION_GRAPH_BY_AD_ID;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_PAID_BY_AD_ID"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_PAID_BY_AD_ID;
			}
			else if (name.Equals("POST_VIDEO_VIEWS_PAID_BY_AD_ID_UNIQUE"))
			{
				result = InsightMetric.POST_VIDEO_VIEWS_PAID_BY_AD_ID_UNIQUE;
			}
			else if (name.Equals("DOMAIN_FEED_CLICKS"))
			{
				result = InsightMetric.DOMAIN_FEED_CLICKS;
			}
			else if (name.Equals("DOMAIN_FEED_VIEWS"))
			{
				result = InsightMetric.DOMAIN_FEED_VIEWS;
			}
			else if (name.Equals("DOMAIN_STORIES"))
			{
				result = InsightMetric.DOMAIN_STORIES;
			}
			else if (name.Equals("DOMAIN_WIDGET_COMMENTS_ADDS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_COMMENTS_ADDS;
			}
			else if (name.Equals("DOMAIN_WIDGET_COMMENTS_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_COMMENTS_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_COMMENTS_FEED_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_COMMENTS_FEED_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_COMMENTS_FEED_CLICKS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_COMMENTS_FEED_CLICKS;
			}
			else if (name.Equals("DOMAIN_WIDGET_LIKE_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_LIKE_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_LIKES"))
			{
				result = InsightMetric.DOMAIN_WIDGET_LIKES;
			}
			else if (name.Equals("DOMAIN_WIDGET_LIKE_FEED_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_LIKE_FEED_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_LIKE_FEED_CLICKS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_LIKE_FEED_CLICKS;
			}
			else if (name.Equals("DOMAIN_WIDGET_SEND_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_SEND_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_SEND_CLICKS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_SEND_CLICKS;
			}
			else if (name.Equals("DOMAIN_WIDGET_SEND_INBOX_VIEWS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_SEND_INBOX_VIEWS;
			}
			else if (name.Equals("DOMAIN_WIDGET_SEND_INBOX_CLICKS"))
			{
				result = InsightMetric.DOMAIN_WIDGET_SEND_INBOX_CLICKS;
			}
			// Returns the first exact match, or PAGE_STORIES when no branch matched.
			return result;
		}

		/// <summary>
		/// Returns the comma-separated period values allowed for a metric. Order matters to
		/// BuildSchema: the first value becomes the schema's default Period, and the last is sent
		/// in the discovery query. A metric with no case returns an empty string.
		/// </summary>
		public static string GetPeriodValues(InsightMetric metric)
		{
			// An empty string is the result for any metric value that matches no case below.
			string result = "";
			switch (metric)
			{
			// Page-level metrics in this group allow three periods. Example: PAGE_ENGAGED_USERS
			// gives "day,week,days_28", so discovery uses days_28 and the schema default is day.
			case InsightMetric.PAGE_STORIES:
			case InsightMetric.PAGE_STORYTELLERS:
			case InsightMetric.PAGE_STORIES_BY_STORY_TYPE:
			case InsightMetric.PAGE_STORYTELLERS_BY_STORY_TYPE:
			case InsightMetric.PAGE_STORYTELLERS_BY_AGE_GENDER:
			case InsightMetric.PAGE_STORYTELLERS_BY_CITY:
			case InsightMetric.PAGE_STORYTELLERS_BY_COUNTRY:
			case InsightMetric.PAGE_STORYTELLERS_BY_LOCALE:
			case InsightMetric.PAGE_IMPRESSIONS:
			case InsightMetric.PAGE_IMPRESSIONS_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_PAID:
			case InsightMetric.PAGE_IMPRESSIONS_PAID_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_ORGANIC:
			case InsightMetric.PAGE_IMPRESSIONS_ORGANIC_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_VIRAL:
			case InsightMetric.PAGE_IMPRESSIONS_VIRAL_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_BY_STORY_TYPE:
			case InsightMetric.PAGE_IMPRESSIONS_BY_STORY_TYPE_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_BY_CITY_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_BY_AGE_GENDER_UNIQUE:
			case InsightMetric.PAGE_IMPRESSIONS_FREQUENCY_DISTRIBUTION:
			case InsightMetric.PAGE_IMPRESSIONS_VIRAL_FREQUENCY_DISTRIBUTION:
			case InsightMetric.PAGE_IMPRESSIONS_BY_PAID_NON_PAID:
			case InsightMetric.PAGE_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE:
			case InsightMetric.PAGE_ENGAGED_USERS:
			case InsightMetric.PAGE_CONSUMPTIONS:
			case InsightMetric.PAGE_CONSUMPTIONS_UNIQUE:
			case InsightMetric.PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE:
			case InsightMetric.PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE_UNIQUE:
			case InsightMetric.PAGE_PLACES_CHECKIN_TOTAL:
			case InsightMetric.PAGE_PLACES_CHECKIN_TOTAL_UNIQUE:
			case InsightMetric.PAGE_PLACES_CHECKIN_MOBILE:
			case InsightMetric.PAGE_PLACES_CHECKIN_MOBILE_UNIQUE:
			case InsightMetric.PAGE_NEGATIVE_FEEDBACK:
			case InsightMetric.PAGE_NEGATIVE_FEEDBACK_UNIQUE:
			case InsightMetric.PAGE_NEGATIVE_FEEDBACK_BY_TYPE:
			case InsightMetric.PAGE_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE:
			case InsightMetric.PAGE_POSITIVE_FEEDBACK_BY_TYPE:
			case InsightMetric.PAGE_POSITIVE_FEEDBACK_BY_TYPE_UNIQUE:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_UNIQUE:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_PAID:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_PAID_UNIQUE:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_ORGANIC:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_ORGANIC_UNIQUE:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_VIRAL:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_VIRAL_UNIQUE:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_FREQUENCY_DISTRIBUTION:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID:
			case InsightMetric.PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE:
				result = "day,week,days_28";
				break;
			// Post metrics, video metrics and PAGE_FANS with its breakdowns have only lifetime, so
			// one value serves as both the query period and the default.
			case InsightMetric.POST_STORIES:
			case InsightMetric.POST_STORYTELLERS:
			case InsightMetric.POST_STORIES_BY_ACTION_TYPE:
			case InsightMetric.POST_STORYTELLERS_BY_ACTION_TYPE:
			case InsightMetric.PAGE_FANS:
			case InsightMetric.PAGE_FANS_LOCALE:
			case InsightMetric.PAGE_FANS_CITY:
			case InsightMetric.PAGE_FANS_COUNTRY:
			case InsightMetric.PAGE_FANS_GENDER_AGE:
			case InsightMetric.POST_IMPRESSIONS:
			case InsightMetric.POST_IMPRESSIONS_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_PAID:
			case InsightMetric.POST_IMPRESSIONS_PAID_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_FAN:
			case InsightMetric.POST_IMPRESSIONS_FAN_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_FAN_PAID:
			case InsightMetric.POST_IMPRESSIONS_FAN_PAID_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_ORGANIC:
			case InsightMetric.POST_IMPRESSIONS_ORGANIC_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_VIRAL:
			case InsightMetric.POST_IMPRESSIONS_VIRAL_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_BY_STORY_TYPE:
			case InsightMetric.POST_IMPRESSIONS_BY_STORY_TYPE_UNIQUE:
			case InsightMetric.POST_IMPRESSIONS_BY_PAID_NON_PAID:
			case InsightMetric.POST_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE:
			case InsightMetric.POST_CONSUMPTIONS:
			case InsightMetric.POST_CONSUMPTIONS_UNIQUE:
			case InsightMetric.POST_CONSUMPTIONS_BY_TYPE:
			case InsightMetric.POST_CONSUMPTIONS_BY_TYPE_UNIQUE:
			case InsightMetric.POST_ENGAGED_USERS:
			case InsightMetric.POST_NEGATIVE_FEEDBACK:
			case InsightMetric.POST_NEGATIVE_FEEDBACK_UNIQUE:
			case InsightMetric.POST_NEGATIVE_FEEDBACK_BY_TYPE:
			case InsightMetric.POST_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE:
			case InsightMetric.POST_VIDEO_AVG_TIME_WATCHED:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_ORGANIC:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_ORGANIC_UNIQUE:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_UNIQUE:
			case InsightMetric.POST_VIDEO_LENGTH:
			case InsightMetric.POST_VIDEO_RETENTION_GRAPH:
			case InsightMetric.POST_VIDEO_VIEWS_ORGANIC:
			case InsightMetric.POST_VIDEO_VIEWS_ORGANIC_UNIQUE:
			case InsightMetric.POST_VIDEO_VIEWS_PAID:
			case InsightMetric.POST_VIDEO_VIEWS_PAID_UNIQUE:
			case InsightMetric.POST_VIDEO_AVG_TIME_WATCHED_BY_AD_ID:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID:
			case InsightMetric.POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID_UNIQUE:
			case InsightMetric.POST_VIDEO_RETENTION_GRAPH_BY_AD_ID:
			case InsightMetric.POST_VIDEO_VIEWS_PAID_BY_AD_ID:
			case InsightMetric.POST_VIDEO_VIEWS_PAID_BY_AD_ID_UNIQUE:
				result = "lifetime";
				break;
			// These page metrics have day only, so day is used both for discovery and as the
			// default.
			case InsightMetric.PAGE_FANS_ONLINE:
			case InsightMetric.PAGE_FANS_ONLINE_PER_DAY:
			case InsightMetric.PAGE_PLACES_CHECKINS_BY_AGE_GENDER:
			case InsightMetric.PAGE_PLACES_CHECKINS_BY_LOCALE:
			case InsightMetric.PAGE_PLACES_CHECKINS_BY_COUNTRY:
			case InsightMetric.PAGE_FAN_ADDS:
			case InsightMetric.PAGE_FAN_ADDS_UNIQUE:
			case InsightMetric.PAGE_FANS_BY_LIKE_SOURCE:
			case InsightMetric.PAGE_FANS_BY_LIKE_SOURCE_UNIQUE:
			case InsightMetric.PAGE_FAN_REMOVES:
			case InsightMetric.PAGE_FAN_REMOVES_UNIQUE:
			case InsightMetric.PAGE_FANS_BY_UNLIKE_SOURCE_UNIQUE:
			case InsightMetric.PAGE_TAB_VIEWS_LOGIN_TOP_UNIQUE:
			case InsightMetric.PAGE_TAB_VIEWS_LOGIN_TOP:
			case InsightMetric.PAGE_TAB_VIEWS_LOGOUT_TOP:
			case InsightMetric.PAGE_VIEWS:
			case InsightMetric.PAGE_VIEWS_UNIQUE:
			case InsightMetric.PAGE_VIEWS_LOGIN:
			case InsightMetric.PAGE_VIEWS_LOGIN_UNIQUE:
			case InsightMetric.PAGE_VIEWS_LOGOUT:
			case InsightMetric.PAGE_VIEWS_EXTERNAL_REFERRALS:
				result = "day";
				break;
			// Domain metrics allow day and lifetime. Discovery queries lifetime, the last entry,
			// while the schema defaults to day.
			case InsightMetric.DOMAIN_FEED_CLICKS:
			case InsightMetric.DOMAIN_FEED_VIEWS:
			case InsightMetric.DOMAIN_STORIES:
			case InsightMetric.DOMAIN_WIDGET_COMMENTS_ADDS:
			case InsightMetric.DOMAIN_WIDGET_COMMENTS_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_COMMENTS_FEED_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_COMMENTS_FEED_CLICKS:
			case InsightMetric.DOMAIN_WIDGET_LIKE_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_LIKES:
			case InsightMetric.DOMAIN_WIDGET_LIKE_FEED_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_LIKE_FEED_CLICKS:
			case InsightMetric.DOMAIN_WIDGET_SEND_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_SEND_CLICKS:
			case InsightMetric.DOMAIN_WIDGET_SEND_INBOX_VIEWS:
			case InsightMetric.DOMAIN_WIDGET_SEND_INBOX_CLICKS:
				result = "day,lifetime";
				break;
			}
			// Returns the list chosen by the switch, or the empty string when no case matched.
			return result;
		}

		/// <summary>
		/// One discovered column as BuildSchema records it. Being a struct, each copy held in the
		/// list is independent, so all fields must be set before Add.
		/// </summary>
		private struct InsightColumn
		{
			/// <summary>
			/// Display name: the raw key with its first six characters removed (uppercased for the
			/// four country metrics), or the fixed name Value.
			/// </summary>
			public string Name;

			/// <summary>
			/// string, integer or double, inferred from the first value seen for the column. It
			/// goes into the xs:type attribute.
			/// </summary>
			public string DataType;

			/// <summary>
			/// Fixed text built from the column name, emitted as the attribute's description.
			/// </summary>
			public string Description;
		}

		/// <summary>
		/// Insight metrics known to ParseMetric and GetPeriodValues. Members take implicit values
		/// from 0 in declaration order. Adding a member means adding a branch in ParseMetric and a
		/// case in GetPeriodValues.
		/// </summary>
		public enum InsightMetric
		{
			/// <summary>
			/// Value 0, which is also the default value of the enum and the result ParseMetric
			/// returns for unrecognised names.
			/// </summary>
			PAGE_STORIES,
			PAGE_STORYTELLERS,
			PAGE_STORIES_BY_STORY_TYPE,
			PAGE_STORYTELLERS_BY_STORY_TYPE,
			PAGE_STORYTELLERS_BY_AGE_GENDER,
			PAGE_STORYTELLERS_BY_CITY,
			PAGE_STORYTELLERS_BY_COUNTRY,
			PAGE_STORYTELLERS_BY_LOCALE,
			/// <summary>
			/// The four POST_STORIES members map to lifetime in GetPeriodValues, unlike the
			/// PAGE_STORIES members above them, which map to day,week,days_28.
			/// </summary>
			POST_STORIES,
			POST_STORYTELLERS,
			POST_STORIES_BY_ACTION_TYPE,
			POST_STORYTELLERS_BY_ACTION_TYPE,
			PAGE_IMPRESSIONS,
			PAGE_IMPRESSIONS_UNIQUE,
			PAGE_IMPRESSIONS_PAID,
			PAGE_IMPRESSIONS_PAID_UNIQUE,
			PAGE_IMPRESSIONS_ORGANIC,
			PAGE_IMPRESSIONS_ORGANIC_UNIQUE,
			PAGE_IMPRESSIONS_VIRAL,
			PAGE_IMPRESSIONS_VIRAL_UNIQUE,
			PAGE_IMPRESSIONS_BY_STORY_TYPE,
			PAGE_IMPRESSIONS_BY_STORY_TYPE_UNIQUE,
			PAGE_IMPRESSIONS_BY_CITY_UNIQUE,
			PAGE_IMPRESSIONS_BY_COUNTRY_UNIQUE,
			PAGE_IMPRESSIONS_BY_AGE_GENDER_UNIQUE,
			PAGE_IMPRESSIONS_FREQUENCY_DISTRIBUTION,
			PAGE_IMPRESSIONS_VIRAL_FREQUENCY_DISTRIBUTION,
			PAGE_IMPRESSIONS_BY_PAID_NON_PAID,
			PAGE_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE,
			PAGE_ENGAGED_USERS,
			PAGE_CONSUMPTIONS,
			PAGE_CONSUMPTIONS_UNIQUE,
			PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE,
			PAGE_CONSUMPTIONS_BY_CONSUMPTION_TYPE_UNIQUE,
			PAGE_PLACES_CHECKIN_TOTAL,
			PAGE_PLACES_CHECKIN_TOTAL_UNIQUE,
			PAGE_PLACES_CHECKIN_MOBILE,
			PAGE_PLACES_CHECKIN_MOBILE_UNIQUE,
			PAGE_PLACES_CHECKINS_BY_AGE_GENDER,
			PAGE_PLACES_CHECKINS_BY_LOCALE,
			PAGE_PLACES_CHECKINS_BY_COUNTRY,
			PAGE_NEGATIVE_FEEDBACK,
			PAGE_NEGATIVE_FEEDBACK_UNIQUE,
			PAGE_NEGATIVE_FEEDBACK_BY_TYPE,
			PAGE_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE,
			PAGE_POSITIVE_FEEDBACK_BY_TYPE,
			PAGE_POSITIVE_FEEDBACK_BY_TYPE_UNIQUE,
			/// <summary>
			/// PAGE_FANS_ONLINE and PAGE_FANS_ONLINE_PER_DAY map to day, while PAGE_FANS and its
			/// breakdowns that follow map to lifetime.
			/// </summary>
			PAGE_FANS_ONLINE,
			PAGE_FANS_ONLINE_PER_DAY,
			PAGE_FANS,
			PAGE_FANS_LOCALE,
			PAGE_FANS_CITY,
			/// <summary>
			/// One of the four metrics whose value_* column names BuildSchema uppercases.
			/// </summary>
			PAGE_FANS_COUNTRY,
			PAGE_FANS_GENDER_AGE,
			PAGE_FAN_ADDS,
			PAGE_FAN_ADDS_UNIQUE,
			PAGE_FANS_BY_LIKE_SOURCE,
			PAGE_FANS_BY_LIKE_SOURCE_UNIQUE,
			PAGE_FAN_REMOVES,
			PAGE_FAN_REMOVES_UNIQUE,
			PAGE_FANS_BY_UNLIKE_SOURCE_UNIQUE,
			PAGE_TAB_VIEWS_LOGIN_TOP_UNIQUE,
			PAGE_TAB_VIEWS_LOGIN_TOP,
			PAGE_TAB_VIEWS_LOGOUT_TOP,
			PAGE_VIEWS,
			PAGE_VIEWS_UNIQUE,
			PAGE_VIEWS_LOGIN,
			PAGE_VIEWS_LOGIN_UNIQUE,
			PAGE_VIEWS_LOGOUT,
			PAGE_VIEWS_EXTERNAL_REFERRALS,
			PAGE_POSTS_IMPRESSIONS,
			PAGE_POSTS_IMPRESSIONS_UNIQUE,
			PAGE_POSTS_IMPRESSIONS_PAID,
			PAGE_POSTS_IMPRESSIONS_PAID_UNIQUE,
			PAGE_POSTS_IMPRESSIONS_ORGANIC,
			PAGE_POSTS_IMPRESSIONS_ORGANIC_UNIQUE,
			PAGE_POSTS_IMPRESSIONS_VIRAL,
			PAGE_POSTS_IMPRESSIONS_VIRAL_UNIQUE,
			PAGE_POSTS_IMPRESSIONS_FREQUENCY_DISTRIBUTION,
			PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID,
			PAGE_POSTS_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE,
			POST_IMPRESSIONS,
			POST_IMPRESSIONS_UNIQUE,
			POST_IMPRESSIONS_PAID,
			POST_IMPRESSIONS_PAID_UNIQUE,
			POST_IMPRESSIONS_FAN,
			POST_IMPRESSIONS_FAN_UNIQUE,
			POST_IMPRESSIONS_FAN_PAID,
			POST_IMPRESSIONS_FAN_PAID_UNIQUE,
			POST_IMPRESSIONS_ORGANIC,
			POST_IMPRESSIONS_ORGANIC_UNIQUE,
			POST_IMPRESSIONS_VIRAL,
			POST_IMPRESSIONS_VIRAL_UNIQUE,
			POST_IMPRESSIONS_BY_STORY_TYPE,
			POST_IMPRESSIONS_BY_STORY_TYPE_UNIQUE,
			POST_IMPRESSIONS_BY_PAID_NON_PAID,
			POST_IMPRESSIONS_BY_PAID_NON_PAID_UNIQUE,
			POST_CONSUMPTIONS,
			POST_CONSUMPTIONS_UNIQUE,
			POST_CONSUMPTIONS_BY_TYPE,
			POST_CONSUMPTIONS_BY_TYPE_UNIQUE,
			POST_ENGAGED_USERS,
			POST_NEGATIVE_FEEDBACK,
			POST_NEGATIVE_FEEDBACK_UNIQUE,
			POST_NEGATIVE_FEEDBACK_BY_TYPE,
			POST_NEGATIVE_FEEDBACK_BY_TYPE_UNIQUE,
			POST_VIDEO_AVG_TIME_WATCHED,
			POST_VIDEO_COMPLETE_VIEWS_ORGANIC,
			POST_VIDEO_COMPLETE_VIEWS_ORGANIC_UNIQUE,
			POST_VIDEO_COMPLETE_VIEWS_PAID,
			POST_VIDEO_COMPLETE_VIEWS_PAID_UNIQUE,
			POST_VIDEO_LENGTH,
			POST_VIDEO_RETENTION_GRAPH,
			POST_VIDEO_VIEWS_ORGANIC,
			POST_VIDEO_VIEWS_ORGANIC_UNIQUE,
			POST_VIDEO_VIEWS_PAID,
			POST_VIDEO_VIEWS_PAID_UNIQUE,
			POST_VIDEO_AVG_TIME_WATCHED_BY_AD_ID,
			POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID,
			POST_VIDEO_COMPLETE_VIEWS_PAID_BY_AD_ID_UNIQUE,
			POST_VIDEO_RETENTION_GRAPH_BY_AD_ID,
			POST_VIDEO_VIEWS_PAID_BY_AD_ID,
			POST_VIDEO_VIEWS_PAID_BY_AD_ID_UNIQUE,
			/// <summary>
			/// The DOMAIN members that close the enum map to day,lifetime in GetPeriodValues.
			/// </summary>
			DOMAIN_FEED_CLICKS,
			DOMAIN_FEED_VIEWS,
			DOMAIN_STORIES,
			DOMAIN_WIDGET_COMMENTS_ADDS,
			DOMAIN_WIDGET_COMMENTS_VIEWS,
			DOMAIN_WIDGET_COMMENTS_FEED_VIEWS,
			DOMAIN_WIDGET_COMMENTS_FEED_CLICKS,
			DOMAIN_WIDGET_LIKE_VIEWS,
			DOMAIN_WIDGET_LIKES,
			DOMAIN_WIDGET_LIKE_FEED_VIEWS,
			DOMAIN_WIDGET_LIKE_FEED_CLICKS,
			DOMAIN_WIDGET_SEND_VIEWS,
			DOMAIN_WIDGET_SEND_CLICKS,
			DOMAIN_WIDGET_SEND_INBOX_VIEWS,
			DOMAIN_WIDGET_SEND_INBOX_CLICKS
		}
	}
}

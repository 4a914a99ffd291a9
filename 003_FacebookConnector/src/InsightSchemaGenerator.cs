/*
 * Generates an API script schema file (.rsd) for one app insight and saves it. Execute calls Begin
 * with the request context and then checks the connection's OAuth client id, client secret, access
 * token and Location. GetTableSource then resolves the insight name to an InsightType, picks its
 * description and period list, fills RequestParams and runs one live InsightsConnector operation
 * with them, and builds the script text. WriteSchemaFile saves that text under the insight name
 * and sets the outputs. The static helpers ParseInsightType, GetSupportedPeriods, SelectPeriod and
 * GetInsightDescription touch no instance state, while RequestParams is the state shared between
 * GetTableSource and the live operation.
 */
using System;
using System.IO;

namespace FacebookConnector
{
  internal partial class InsightSchemaGenerator : ReportRequestBase, IRequestHandler
  {
    /// <summary>
    /// Returns the metadata of the API class, including its functional description, input and output parameters.
    /// </summary>
    /// <returns>Returns the API info descriptor as an xml string.</returns>
    public string GetDescription()
    {
      // Delegates to TableSchemaMetadata, so the descriptor is rebuilt from the same fixed
      // literals on each call and never depends on the connection or the request.
      return TableSchemaMetadata();
    }

    /// <summary>
    /// Returns the metadata of the API class, including its functional description, input and output parameters.
    /// </summary>
    /// <returns>Returns the API info descriptor as an xml string.</returns>
    private string TableSchemaMetadata()
    {

      // The input names listed here must stay in step with the GetInput calls in GetTableSource
      // and WriteSchemaFile, because these literals are what callers see as the accepted inputs.
      TextBuilder tablesMetadata = new TextBuilder();
      tablesMetadata.Append("<mirorel:info                     desc='Creates the schema for the tables specified at the Location connection string property.'>");
      tablesMetadata.Append("<input name='InsightName'     desc='The name of the insight to create a table for.' />");
      tablesMetadata.Append("<input name='Target'          desc='The default target for this insight.' />");
      tablesMetadata.Append("<input name='Description'     desc='An optional description for the insight. This will override the description that comes from the data source.' />");
      tablesMetadata.Append("<input name='FromDateTime'    desc='The from date-and-time value.' />");
      tablesMetadata.Append("<input name='ToDateTime'      desc='The to date-and-time value.' />");
      // The tab characters inside these literals are only whitespace between attributes and do not
      // change the parsed XML.
      tablesMetadata.Append("<output name='Result' \t\t\t   desc='Success or Failure.'/>");
      tablesMetadata.Append("<output name='SchemaFile' \t   desc='The generated schema file.'/>");
      tablesMetadata.Append("<output name='Columns' \t\t   desc='The number of columns found.'/>");
      tablesMetadata.Append("</mirorel:info>");

      return tablesMetadata.ToString();
    }

    /// <summary>
    /// Generates a schema (.rsd) file for the requested insight.
    /// </summary>
    /// <param name="context">The request context. Its inputs include:
    /// InsightName, the name of the insight to create a table for;
    /// Target, the default target for this insight;
    /// Description, an optional description for the insight that overrides the default one;
    /// FromDateTime, an optional from date-and-time;
    /// ToDateTime, an optional to date-and-time.</param>
    public void Execute(IRequestContext context)
    {
      // CheckParameters reads the Connection property only after Begin has run with this context.
      Begin(context);

      // All three connection checks run before GetTableSource issues the live InsightsConnector
      // operation and before anything is saved, so a missing property throws with nothing sent or
      // written by this class.
      CheckParameters(Connection);

      //Create file
      string sourceString = GetTableSource(context);
      // The script text is saved only once GetTableSource returns; if the live operation or any
      // lookup throws, no schema file is created and no outputs are set.
      WriteSchemaFile(sourceString, context);
     
    }

    #region RSD Generation

    /// <summary>
    /// The checks run in a fixed order: client id and secret together, then the value from
    /// AccessTokenHelper.b, then Location. The first null or empty value throws with the shared
    /// CreateAppInsightSchemaException key, so a caller sees one problem per attempt.
    /// </summary>
    private void CheckParameters(ConnectionSession connection)
    {
      // Both OAuthClientId and OAuthClientSecret must be non-empty; having one without the other
      // still fails this check.
      bool isValid = !Strings.IsNullOrEmpty(connection.GetConnectionProperty("OAuthClientId")) && !Strings.IsNullOrEmpty(connection.GetConnectionProperty("OAuthClientSecret"));
      if (!isValid)
      {
        throw MessageLocalizer.CreateException("CreateAppInsightSchemaException", "You must be using your own Facebook App to create and retrieve App Insights. Specify the OAuthClientId and OAuthClientSecret connection properties.", new object[0]);
      }
      // This check only requires AccessTokenHelper.b to return a non-empty string for this
      // connection.
      isValid = !Strings.IsNullOrEmpty(AccessTokenHelper.b(connection));
      if (!isValid)
      {
        throw MessageLocalizer.CreateException("CreateAppInsightSchemaException", "The OAuth Access Token must be specified to perform this operation.", new object[0]);
      }

      // Only the presence of Location is tested here, not its form.
      isValid = !Strings.IsNullOrEmpty(connection.GetConnectionProperty("Location"));
      if (!isValid)
      {
        throw MessageLocalizer.CreateException("CreateAppInsightSchemaException", "You must specify the Location connection string property to indicate where the schema file will be saved.", new object[0]);
      }
    }
    
    /// <summary>
    /// Builds the schema text in three stages. It normalises the insight name and resolves its
    /// InsightType, fills RequestParams and runs one live InsightsConnector operation, then
    /// assembles the XML script with the chosen title, description, target default and period list.
    /// Input values are concatenated into the XML as given.
    /// </summary>
    private string GetTableSource(IRequestContext context)
    {
      // The name is lower-cased for the InsightName request parameter but upper-cased for the
      // InsightType lookup and the schema title. For example, 'Api_Calls' yields the parameter
      // 'api_calls' and the title 'API_CALLS'.
      string tableName = context.GetInput("InsightName").ToLower();
      string target = context.GetInput("Target");
      string description = context.GetInput("Description");
      string endDate = context.GetInput("ToDateTime");
      string startDate = context.GetInput("FromDateTime");

      RequestParams.Set("InsightName", tableName);
      tableName = tableName.ToUpper();
      // The parameter is stored before the type is resolved. An unrecognised name is therefore
      // still sent to the live request as typed (lower-cased), while the description and periods
      // come from the fallback type chosen by ParseInsightType.
      var appInsight = ParseInsightType(tableName);

      // A null or empty Description input falls back to the fixed text for the resolved insight,
      // and a supplied one is used verbatim. Either way, a period is appended when it goes into
      // the info element.
      bool noDescription = Strings.IsNullOrEmpty(description);
      if (noDescription)
      {
        description = GetInsightDescription(appInsight);
      }

      // The period list is a comma-separated string whose first entry matters twice: SelectPeriod
      // falls back to it, and it becomes the Period default in the generated file.
      var periods = GetSupportedPeriods(appInsight);
      var periodsSplitted = Strings.Lp(periods, ",");
      // The selected period only feeds the live request. The generated schema's Period default is
      // always periodsSplitted[0], so if SelectPeriod returns range for 'daily,range', the request
      // uses range while the file still defaults to daily.
      var defaultPeriod = SelectPeriod(periodsSplitted, startDate, endDate);
      RequestParams.Set("Period", defaultPeriod);

      // Target and both dates are copied from the inputs without validation here, so the live
      // request sees whatever the caller supplied.
      RequestParams.Set("Target", target);
      RequestParams.Set("Fromdatetime", startDate);
      RequestParams.Set("ToDateTime", endDate);

      // IsApp is set to the string true, mirroring the isapp value the generated script sets for
      // its own GET block.
      RequestParams.Set("IsApp", "true");

      ((CommandRunner)context).RunOperation(new InsightsConnector(), RequestParams);

      // The live operation has already run before any text is built. Its return value is not kept,
      // so the schema text does not depend on what it retrieves, and an exception it raises ends
      // the method before this point.
      TextBuilder script = new TextBuilder();

      script.Append("<api:script xmlns:api=\"http://apiscript.example/ns?v1\">\r\n\r\n");
      // The title and description are placed inside double-quoted attributes exactly as given.
      script.Append("  <api:info title=\"" + tableName + "\" description=\"" + description + ".\">\r\n\r\n");

      // These three attributes are the columns every generated insight table exposes, whatever the
      // insight, with RowNumber as the key. They match the out.rownumber, out.value and out.time
      // fields copied in the GET block below.
      script.Append("    <attr name=\"RowNumber\"     xs:type=\"int\"    readonly=\"true\" key=\"true\"      description=\"The row number of the result.\"/>\r\n");
      script.Append("    <attr name=\"Value\" xs:type=\"int\" readonly=\"true\" description=\"The value valid for the given time.\"/>\r\n");
      script.Append("    <attr name=\"Time\" xs:type=\"datetime\" readonly=\"true\" description=\"The most recent date this insight data is relevant for.\"/>\r\n");

      // The caller's Target becomes the input default, so a Target supplied at generation applies
      // when the file is queried without one. The script's notexists check still throws a 500 if
      // no Target ends up set.
      script.Append("\r\n    <input name=\"Target\" description=\"The target of the insight. This must always be specified.\" default=\"" + target + "\"/>\r\n");

      // values carries the full period string, for example 'daily,hourly,range' for STORY_CLICKS,
      // with its first entry as the default.
      script.Append("    <input name=\"Period\" description=\"The period for the insight. This must always be specified.\" default=\"" + periodsSplitted[0] + "\" values=\"" + periods + "\"/>\r\n");
      script.Append("    <input name=\"FromDateTime\" description=\"The earliest time for insight data to have been collected.\"/>\r\n");
      script.Append("    <input name=\"ToDateTime\" description=\"The latest time for insight data to have been collected.\"/>\r\n");

      script.Append("  </api:info>\r\n\r\n\r\n");

      // The GET block fixes insightname and isapp, rejects a missing Target, then calls
      // facebookadoRetrieveInsights and pushes one row for each output that has a time value.
      script.Append("<api:script method='GET'>\r\n");
      // Lower-casing the name again keeps the script's insightname identical to the InsightName
      // request parameter set earlier.
      script.Append("  <api:set attr=\"insightname\" value=\"" + tableName.ToLower() + "\"/>\r\n");
      script.Append("  <api:set attr=\"isapp\" value=\"true\"/>\r\n");
      script.Append("  <api:notexists attr=\"Target\">\r\n");
      script.Append("    <api:throw code=\"500\" desc=\"A target must be specified to retrieve insights!\"/>\r\n");
      script.Append("  </api:notexists>\r\n");

      script.Append("  <api:set attr=\"today\" value=\"[ nothing | def() | todate ]\"/>\r\n");
      script.Append("  <api:call op=\"facebookadoRetrieveInsights\" output=\"out\">\r\n");
      // Outputs without out.time are skipped, so only outputs carrying a time become result rows.
      script.Append("    <api:exists attr=\"out.time\">\r\n");
      script.Append("      <api:set attr=\"toout.time\" value=\"[out.time | def()]\"/>\r\n");

      script.Append("      <api:set attr=\"toout.value\" value=\"[out.value | def()]\"/>\r\n");
      script.Append("      <api:set attr=\"toout.rownumber\" value=\"[out.rownumber | def()]\"/>\r\n");
      script.Append("      <api:push item=\"toout\"/>\r\n");
      script.Append("    </api:exists>\r\n");
      script.Append("  </api:call>\r\n");
      // The first closing tag ends the GET block opened above, and the second ends the outer
      // api:script element.
      script.Append("\n</api:script>\r\n\r\n\r\n");
      script.Append("</api:script>");

      string text = script.ToString();
      return text;
    }

    /// <summary>
    /// Saves the script under the upper-cased insight name with an .rsd extension, then reports
    /// success through the context.
    /// </summary>
    private void WriteSchemaFile(string source, IRequestContext context)
    {
      // The name is read again from the context rather than passed in, so it is the same input
      // GetTableSource used. Upper-casing sets the file name's case, so 'api_calls' becomes
      // API_CALLS.rsd.
      string insightName = context.GetInput("InsightName").ToUpper();
      // Any character that Path.GetInvalidFileNameChars reports for the current platform rejects
      // the name. This check runs after the live request in GetTableSource, so a bad name fails
      // only after that request has been made.
      if (insightName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
      {
        throw MessageLocalizer.CreateException("CreateAppInsightSchemaException", "The InsightName contains characters that are not allowed in a file name.", new object[0]);
      }
      // The prefix from Connection.au() gets ContentLengthParser.G() appended only when it does
      // not already end with it. This way the separator is not doubled before the insight name and
      // .rsd are added.
      string fileName = Connection.au();
      bool endsWithSeparator = fileName.EndsWith(ContentLengthParser.G());
      if (!endsWithSeparator)
      {
        fileName += ContentLengthParser.G();
      }
      fileName = fileName + insightName + ".rsd";
      // Strings.p receives the context, the script text and the full file name. The outputs and
      // message below are set only after it returns, so if it throws, result stays unset.
      Strings.p(context, source, fileName, false);
      // The success value is fixed because every failure path before this point throws instead of
      // returning. The output keys are the lower-case result and schemafile.
      context.SetOutput("result", "success");
      context.SetOutput("schemafile", fileName);
      context.AddMessage("Schema: " + insightName + ".rsd", "The schema " + fileName + " was created.");
    }

    /// <summary>
    /// Maps an insight name to an InsightType by exact comparison after upper-casing, so the
    /// caller's case does not matter. An unmatched name, including an empty one, falls through to
    /// the initial API_AVG_REQUEST_TIME. For example, 'api_call' gets that insight's periods and
    /// description while its own name is still used for the title and request.
    /// </summary>
    public static InsightType ParseInsightType(string text)
    {
      InsightType insight = InsightType.API_AVG_REQUEST_TIME;
      // Upper-casing here keeps the method usable on its own, even though GetTableSource already
      // passes an upper-cased name.
      text = text.ToUpper();
      if (text.Equals("API_AVG_REQUEST_TIME"))
      {
        insight = InsightType.API_AVG_REQUEST_TIME;
      }
      else if (text.Equals("API_CALLS"))
      {
        insight = InsightType.API_CALLS;
      }
      else if (text.Equals("API_CALLS_BY_METHOD"))
      {
        insight = InsightType.API_CALLS_BY_METHOD;
      }
      else if (text.Equals("API_ERROR_RATE_BY_METHOD"))
      {
        insight = InsightType.API_ERROR_RATE_BY_METHOD;
      }
      else if (text.Equals("API_ERRORS"))
      {
        insight = InsightType.API_ERRORS;
      }
      else if (text.Equals("API_ERRORS_BY_METHOD"))
      {
        insight = InsightType.API_ERRORS_BY_METHOD;
      }
      else if (text.Equals("APP_BLOCKS"))
      {
        insight = InsightType.APP_BLOCKS;
      }
      else if (text.Equals("APP_CENTER_INITIAL_PERMISSION_GRANTS"))
      {
        insight = InsightType.APP_CENTER_INITIAL_PERMISSION_GRANTS;
      }
      else if (text.Equals("APP_CENTER_INITIAL_PERMISSION_REQUESTS"))
      {
        insight = InsightType.APP_CENTER_INITIAL_PERMISSION_REQUESTS;
      }
      else if (text.Equals("APP_EVENT"))
      {
        insight = InsightType.APP_EVENT;
      }
      else if (text.Equals("APP_NOTIFICATION_CLICKS"))
      {
        insight = InsightType.APP_NOTIFICATION_CLICKS;
      }
      else if (text.Equals("APP_NOTIFICATION_HIDE_RATE"))
      {
        insight = InsightType.APP_NOTIFICATION_HIDE_RATE;
      }
      else if (text.Equals("APP_NOTIFICATION_HIDES"))
      {
        insight = InsightType.APP_NOTIFICATION_HIDES;
      }
      else if (text.Equals("APP_NOTIFICATION_IMPLICIT_ACCEPTS"))
      {
        insight = InsightType.APP_NOTIFICATION_IMPLICIT_ACCEPTS;
      }
      else if (text.Equals("APP_NOTIFICATION_IMPRESSIONS"))
      {
        insight = InsightType.APP_NOTIFICATION_IMPRESSIONS;
      }
      else if (text.Equals("APP_NOTIFICATION_REJECTS"))
      {
        insight = InsightType.APP_NOTIFICATION_REJECTS;
      }
      else if (text.Equals("APP_NOTIFICATION_SENDS"))
      {
        insight = InsightType.APP_NOTIFICATION_SENDS;
      }
      else if (text.Equals("APP_NOTIFICATION_SPAM_RATE"))
      {
        insight = InsightType.APP_NOTIFICATION_SPAM_RATE;
      }
      else if (text.Equals("APP_NOTIFICATION_SPAM_REPORTS"))
      {
        insight = InsightType.APP_NOTIFICATION_SPAM_REPORTS;
      }
      else if (text.Equals("APP_NOTIFICATION_TOTAL_ACCEPTS"))
      {
        insight = InsightType.APP_NOTIFICATION_TOTAL_ACCEPTS;
      }
      else if (text.Equals("APP_NOTIFICATION_UNHIDES"))
      {
        insight = InsightType.APP_NOTIFICATION_UNHIDES;
      }
      else if (text.Equals("FACEBOOK_FEATURES_MONTHLY_ACTIVE_USERS"))
      {
        insight = InsightType.FACEBOOK_FEATURES_MONTHLY_ACTIVE_USERS;
      }
      else if (text.Equals("FACEBOOK_FEATURES_WEEKLY_ACTIVE_USERS"))
      {
        insight = InsightType.FACEBOOK_FEATURES_WEEKLY_ACTIVE_USERS;
      }
      else if (text.Equals("FACEBOOK_FEATURES_DAILY_ACTIVE_USERS"))
      {
        insight = InsightType.FACEBOOK_FEATURES_DAILY_ACTIVE_USERS;
      }
      else if (text.Equals("FACEBOOK_LOGIN_TOTAL_USERS"))
      {
        insight = InsightType.FACEBOOK_LOGIN_TOTAL_USERS;
      }
      else if (text.Equals("GAMER_GROUP_JOINS"))
      {
        insight = InsightType.GAMER_GROUP_JOINS;
      }
      else if (text.Equals("GAMER_GROUP_LEAVES"))
      {
        insight = InsightType.GAMER_GROUP_LEAVES;
      }
      else if (text.Equals("GAMER_GROUP_POST_COMMENTS"))
      {
        insight = InsightType.GAMER_GROUP_POST_COMMENTS;
      }
      else if (text.Equals("GAMER_GROUP_POST_LIKES"))
      {
        insight = InsightType.GAMER_GROUP_POST_LIKES;
      }
      else if (text.Equals("GAMER_GROUP_POSTS"))
      {
        insight = InsightType.GAMER_GROUP_POSTS;
      }
      else if (text.Equals("GAMER_GROUP_SESSION_START_GUESTS"))
      {
        insight = InsightType.GAMER_GROUP_SESSION_START_GUESTS;
      }
      else if (text.Equals("GAMER_GROUP_SESSION_START_MEMBERS"))
      {
        insight = InsightType.GAMER_GROUP_SESSION_START_MEMBERS;
      }
      else if (text.Equals("GAMER_GROUP_VISITS"))
      {
        insight = InsightType.GAMER_GROUP_VISITS;
      }
      else if (text.Equals("INITIAL_PERMISSION_GRANTS"))
      {
        insight = InsightType.INITIAL_PERMISSION_GRANTS;
      }
      else if (text.Equals("LOGIN_DIALOG_ADDITIONAL_PERMISSION_GRANTS"))
      {
        insight = InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_GRANTS;
      }
      else if (text.Equals("LOGIN_DIALOG_ADDITIONAL_PERMISSION_REQUESTS"))
      {
        insight = InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_REQUESTS;
      }
      else if (text.Equals("LOGIN_DIALOG_INITIAL_PERMISSION_GRANTS"))
      {
        insight = InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_GRANTS;
      }
      else if (text.Equals("LOGIN_DIALOG_INITIAL_PERMISSION_REQUESTS"))
      {
        insight = InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_REQUESTS;
      }
      else if (text.Equals("LOGIN_DIALOG_PUBLISH_PERMISSION_GRANTS"))
      {
        insight = InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_GRANTS;
      }
      else if (text.Equals("LOGIN_DIALOG_PUBLISH_PERMISSION_REQUESTS"))
      {
        insight = InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_REQUESTS;
      }
      else if (text.Equals("MOBILE_REFERRAL_INSTALLS"))
      {
        insight = InsightType.MOBILE_REFERRAL_INSTALLS;
      }
      else if (text.Equals("MOBILE_REFERRALS"))
      {
        insight = InsightType.MOBILE_REFERRALS;
      }
      else if (text.Equals("PAYMENTS_DAILY_CHARGEBACKS"))
      {
        insight = InsightType.PAYMENTS_DAILY_CHARGEBACKS;
      }
      else if (text.Equals("PAYMENTS_DAILY_REFUNDS"))
      {
        insight = InsightType.PAYMENTS_DAILY_REFUNDS;
      }
      else if (text.Equals("PAYMENTS_DAILY_SPEND"))
      {
        insight = InsightType.PAYMENTS_DAILY_SPEND;
      }
      else if (text.Equals("PERMISSION_REVOCATIONS"))
      {
        insight = InsightType.PERMISSION_REVOCATIONS;
      }
      else if (text.Equals("REQUEST_ACCEPTS"))
      {
        insight = InsightType.REQUEST_ACCEPTS;
      }
      else if (text.Equals("REQUEST_BLOCKS"))
      {
        insight = InsightType.REQUEST_BLOCKS;
      }
      else if (text.Equals("REQUEST_IMPRESSIONS"))
      {
        insight = InsightType.REQUEST_IMPRESSIONS;
      }
      else if (text.Equals("REQUEST_SENDS"))
      {
        insight = InsightType.REQUEST_SENDS;
      }
      else if (text.Equals("REQUEST_SPAM_RATE"))
      {
        insight = InsightType.REQUEST_SPAM_RATE;
      }
      else if (text.Equals("STORY_CLICKS"))
      {
        insight = InsightType.STORY_CLICKS;
      }
      else if (text.Equals("STORY_COMMENTS"))
      {
        insight = InsightType.STORY_COMMENTS;
      }
      else if (text.Equals("STORY_IMPRESSIONS"))
      {
        insight = InsightType.STORY_IMPRESSIONS;
      }
      else if (text.Equals("STORY_LIKES"))
      {
        insight = InsightType.STORY_LIKES;
      }
      else if (text.Equals("STORY_PUBLISHES"))
      {
        insight = InsightType.STORY_PUBLISHES;
      }
      else if (text.Equals("STORY_SPAM_RATE"))
      {
        insight = InsightType.STORY_SPAM_RATE;
      }
      else if (text.Equals("STRUCTURED_REQUEST_ACCEPTS"))
      {
        insight = InsightType.STRUCTURED_REQUEST_ACCEPTS;
      }
      else if (text.Equals("STRUCTURED_REQUEST_IMPRESSIONS"))
      {
        insight = InsightType.STRUCTURED_REQUEST_IMPRESSIONS;
      }
      else if (text.Equals("STRUCTURED_REQUEST_SENDS"))
      {
        insight = InsightType.STRUCTURED_REQUEST_SENDS;
      }
      else if (text.Equals("TOTAL_REFERRALS"))
      {
        insight = InsightType.TOTAL_REFERRALS;
      }

      return insight;
    }

    /// <summary>
    /// Returns the comma-separated periods for an insight, and every value ParseInsightType can
    /// return falls into one of the four lists. Order matters because callers treat the first entry
    /// as the default. daily leads every list except FACEBOOK_LOGIN_TOTAL_USERS, which has only
    /// lifetime. A value matching no case returns the empty string.
    /// </summary>
    public static string GetSupportedPeriods(InsightType insight)
    {
      string result = "";

      switch (insight)
      {
        case InsightType.API_CALLS_BY_METHOD:
        case InsightType.API_ERROR_RATE_BY_METHOD:
        case InsightType.API_ERRORS_BY_METHOD:
        case InsightType.FACEBOOK_FEATURES_MONTHLY_ACTIVE_USERS:
        case InsightType.FACEBOOK_FEATURES_WEEKLY_ACTIVE_USERS:
        case InsightType.FACEBOOK_FEATURES_DAILY_ACTIVE_USERS:
        result = "daily";
        break;

        case InsightType.FACEBOOK_LOGIN_TOTAL_USERS:
        result = "lifetime";
        break;

        case InsightType.API_AVG_REQUEST_TIME:
        case InsightType.API_CALLS:
        case InsightType.API_ERRORS:
        case InsightType.APP_BLOCKS:
        case InsightType.GAMER_GROUP_JOINS:
        case InsightType.GAMER_GROUP_LEAVES:
        case InsightType.GAMER_GROUP_POST_COMMENTS:
        case InsightType.GAMER_GROUP_POST_LIKES:
        case InsightType.GAMER_GROUP_POSTS:
        case InsightType.GAMER_GROUP_SESSION_START_GUESTS:
        case InsightType.GAMER_GROUP_SESSION_START_MEMBERS:
        case InsightType.GAMER_GROUP_VISITS:
        case InsightType.INITIAL_PERMISSION_GRANTS:
        case InsightType.PAYMENTS_DAILY_CHARGEBACKS:
        case InsightType.PAYMENTS_DAILY_REFUNDS:
        case InsightType.PAYMENTS_DAILY_SPEND:
        case InsightType.REQUEST_ACCEPTS:
        case InsightType.REQUEST_IMPRESSIONS:
        case InsightType.STRUCTURED_REQUEST_ACCEPTS:
        case InsightType.STRUCTURED_REQUEST_IMPRESSIONS:
        case InsightType.STRUCTURED_REQUEST_SENDS:
        result = "daily,range";
        break;

        case InsightType.APP_CENTER_INITIAL_PERMISSION_GRANTS:
        case InsightType.APP_CENTER_INITIAL_PERMISSION_REQUESTS:
        case InsightType.APP_EVENT:
        case InsightType.APP_NOTIFICATION_CLICKS:
        case InsightType.APP_NOTIFICATION_HIDE_RATE:
        case InsightType.APP_NOTIFICATION_HIDES:
        case InsightType.APP_NOTIFICATION_IMPLICIT_ACCEPTS:
        case InsightType.APP_NOTIFICATION_IMPRESSIONS:
        case InsightType.APP_NOTIFICATION_REJECTS:
        case InsightType.APP_NOTIFICATION_SENDS:
        case InsightType.APP_NOTIFICATION_SPAM_RATE:
        case InsightType.APP_NOTIFICATION_SPAM_REPORTS:
        case InsightType.APP_NOTIFICATION_TOTAL_ACCEPTS:
        case InsightType.APP_NOTIFICATION_UNHIDES:
        case InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_GRANTS:
        case InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_REQUESTS:
        case InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_GRANTS:
        case InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_REQUESTS:
        case InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_GRANTS:
        case InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_REQUESTS:
        case InsightType.MOBILE_REFERRAL_INSTALLS:
        case InsightType.MOBILE_REFERRALS:
        case InsightType.PERMISSION_REVOCATIONS:
        case InsightType.REQUEST_BLOCKS:
        case InsightType.REQUEST_SENDS:
        case InsightType.REQUEST_SPAM_RATE:
        case InsightType.STORY_CLICKS:
        case InsightType.STORY_COMMENTS:
        case InsightType.STORY_IMPRESSIONS:
        case InsightType.STORY_LIKES:
        case InsightType.STORY_PUBLISHES:
        case InsightType.STORY_SPAM_RATE:
        case InsightType.TOTAL_REFERRALS:
        // This is the widest list. With both dates set, SelectPeriod tests daily, then hourly,
        // then range, and stops at the first entry StringHelper.C accepts against range.
        result = "daily,hourly,range";
        break;
      }

      return result;
    }

    /// <summary>
    /// Starts from periods[0] and changes it only when both start and end are non-empty. It then
    /// returns the first entry for which StringHelper.C with range is true, or keeps periods[0] if
    /// none is. With one date missing, the result is always the first entry, for example daily for
    /// 'daily,range'. An empty array makes periods[0] throw IndexOutOfRangeException.
    /// </summary>
    public static string SelectPeriod(string[] periods, string start, string end)
    {
      string defaultPeriod = periods[0];
      //when both dates are given, prefer the range period if the insight supports it
      if (!Strings.IsNullOrEmpty(start) && !Strings.IsNullOrEmpty(end))
      {
        var candidates = periods;
        for (int index = 0; index < candidates.Length; index++)
        {
          string aggregation = candidates[index];
          bool isRange = StringHelper.C(aggregation, "range");
          if (isRange)
          {
            defaultPeriod = aggregation;
            // Breaking here keeps the earliest match, so list order decides which entry wins if
            // several pass.
            break;
          }
        }
      }

      return defaultPeriod;
    }

    /// <summary>
    /// Returns the default description of the given insight.
    /// </summary>
    /// <param name="insight"></param>
    /// <returns></returns>
    public static string GetInsightDescription(InsightType insight)
    {
      // Unlisted values give an empty string, and GetTableSource uses this text only when no
      // Description input was supplied. Some insights share a text; for example, both LOGIN_DIALOG
      // grants values return Login Dialog Accepts.
      string result = "";

      switch (insight)
      {
        case InsightType.API_AVG_REQUEST_TIME:
        result = "Average time for API requests from your app in milliseconds.";
        break;

        case InsightType.API_CALLS:
        result = "Total API calls from your app.";
        break;

        case InsightType.API_CALLS_BY_METHOD:
        result = "Sampled API calls from your app.";
        break;

        case InsightType.API_ERROR_RATE_BY_METHOD:
        result = "Sampled average number of errors per API request from your app.";
        break;

        case InsightType.API_ERRORS:
        result = "Total API errors from your app.";
        break;

        case InsightType.API_ERRORS_BY_METHOD:
        result = "Sampled API errors from your app.";
        break;

        case InsightType.APP_BLOCKS:
        result = "Blocks of your app.";
        break;

        case InsightType.APP_CENTER_INITIAL_PERMISSION_GRANTS:
        result = "App Center Accepts.";
        break;

        case InsightType.APP_CENTER_INITIAL_PERMISSION_REQUESTS:
        result = "App Center Impressons.";
        break;

        case InsightType.APP_EVENT:
        result = "Custom Events logged for your app.";
        break;

        case InsightType.APP_NOTIFICATION_CLICKS:
        result = "Clicks on notifications sent by App to User.";
        break;

        case InsightType.APP_NOTIFICATION_HIDE_RATE:
        // The rate texts describe values per 10k impressions, yet the generated schema declares
        // Value as int for every insight.
        result = "App To User notifications hidden per 10k impressions.";
        break;

        case InsightType.APP_NOTIFICATION_HIDES:
        result = "Hides on notifications sent by App to User.";
        break;

        case InsightType.APP_NOTIFICATION_IMPLICIT_ACCEPTS:
        result = "App to User Notification Implicit Accepts.";
        break;

        case InsightType.APP_NOTIFICATION_IMPRESSIONS:
        result = "Impressions for notifications sent by App to User.";
        break;

        case InsightType.APP_NOTIFICATION_REJECTS:
        result = "App to User Notification Rejects.";
        break;

        case InsightType.APP_NOTIFICATION_SENDS:
        result = "App to User Notifications Published.";
        break;

        case InsightType.APP_NOTIFICATION_SPAM_RATE:
        result = "App To User notifications marked as spam per 10k impressions.";
        break;

        case InsightType.APP_NOTIFICATION_SPAM_REPORTS:
        result = "Spam reports on notifications sent by App to User.";
        break;

        case InsightType.APP_NOTIFICATION_TOTAL_ACCEPTS:
        result = "App to User Notification Total Accepts explicit and implicit.";
        break;

        case InsightType.APP_NOTIFICATION_UNHIDES:
        result = "Unhides of previously hidden App To User notifications.";
        break;

        case InsightType.FACEBOOK_FEATURES_MONTHLY_ACTIVE_USERS:
        result = "Daily counts of users who have engaged with your app or viewed your app during past 30 days.";
        break;

        case InsightType.FACEBOOK_FEATURES_WEEKLY_ACTIVE_USERS:
        result = "Daily counts of users who have engaged with your app or viewed your app during past 7 days.";
        break;

        case InsightType.FACEBOOK_FEATURES_DAILY_ACTIVE_USERS:
        result = "Daily counts of users who have engaged with your app or viewed your app.";
        break;

        case InsightType.FACEBOOK_LOGIN_TOTAL_USERS:
        result = "Total accepts of your app terms of service or connections to your Connect app.";
        break;

        case InsightType.GAMER_GROUP_JOINS:
        result = "Group joins within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_LEAVES:
        result = "Group leaves within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_POST_COMMENTS:
        result = "Comments within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_POST_LIKES:
        result = "Likes of posts within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_POSTS:
        result = "Posts within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_SESSION_START_GUESTS:
        result = "Guest session starts within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_SESSION_START_MEMBERS:
        result = "Member session starts within gamer groups.";
        break;

        case InsightType.GAMER_GROUP_VISITS:
        result = "Number of visits to a gamer group.";
        break;

        case InsightType.INITIAL_PERMISSION_GRANTS:
        result = "Total accepts from all sources.";
        break;

        case InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_GRANTS:
        result = "Login Dialog Accepts.";
        break;

        case InsightType.LOGIN_DIALOG_ADDITIONAL_PERMISSION_REQUESTS:
        result = "Login Dialog Impressions.";
        break;

        case InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_GRANTS:
        result = "Login Dialog Accepts.";
        break;

        case InsightType.LOGIN_DIALOG_INITIAL_PERMISSION_REQUESTS:
        result = "Login Dialog Impressions.";
        break;

        case InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_GRANTS:
        result = "Publish Permission Request Grants.";
        break;

        case InsightType.LOGIN_DIALOG_PUBLISH_PERMISSION_REQUESTS:
        result = "Publish Permission Request Impressions.";
        break;

        case InsightType.MOBILE_REFERRAL_INSTALLS:
        result = "New mobile referral installations of your app. Follows first use of your application on a mobile device.";
        break;

        case InsightType.MOBILE_REFERRALS:
        result = "App Launches from Facebook on Mobile.";
        break;

        // The payment insights describe amounts but share the same int Value column in the
        // generated schema.
        case InsightType.PAYMENTS_DAILY_CHARGEBACKS:
        result = "Chargeback amount.";
        break;

        case InsightType.PAYMENTS_DAILY_REFUNDS:
        result = "Refund amount.";
        break;

        case InsightType.PAYMENTS_DAILY_SPEND:
        result = "Spend amount.";
        break;

        case InsightType.PERMISSION_REVOCATIONS:
        result = "Users removed premissions for your app or connections to your Connect site.";
        break;

        case InsightType.REQUEST_ACCEPTS:
        result = "Number of requests from your app accepted by your users friends.";
        break;

        case InsightType.REQUEST_BLOCKS:
        result = "Blocked Requests from App.";
        break;

        case InsightType.REQUEST_IMPRESSIONS:
        result = "Number of times a user has seen a request from your app.";
        break;

        case InsightType.REQUEST_SENDS:
        result = "Number of requests from your app sent by your users to their friends.";
        break;

        case InsightType.REQUEST_SPAM_RATE:
        result = "User To User notifications marked as spam per 10k impressions.";
        break;

        case InsightType.STORY_CLICKS:
        result = "The number of clicks on an Open Graph Story from a selected Action.";
        break;

        case InsightType.STORY_COMMENTS:
        result = "The number of comments on an Open Graph Story from a selected Action.";
        break;

        case InsightType.STORY_IMPRESSIONS:
        result = "The number of impressions of an Open Graph Story from a selected Action.";
        break;

        case InsightType.STORY_LIKES:
        result = "The number of likes on an Open Graph Story from a selected Action.";
        break;

        case InsightType.STORY_PUBLISHES:
        result = "The number of Open Graph Actions created by this application.";
        break;

        case InsightType.STORY_SPAM_RATE:
        result = "Story spam reports per 10000 impressions of an Open Graph story.";
        break;

        case InsightType.STRUCTURED_REQUEST_ACCEPTS:
        result = "Number of requests from your app accepted by your users' friends.";
        break;

        case InsightType.STRUCTURED_REQUEST_IMPRESSIONS:
        result = "Number of times a user has seen a request from your app.";
        break;

        case InsightType.STRUCTURED_REQUEST_SENDS:
        result = "Number of requests from your app sent by your users to their friends.";
        break;

        case InsightType.TOTAL_REFERRALS:
        result = "App Launches from Facebook.";
        break;
      }

      return result;
    }

    #endregion
  }
}

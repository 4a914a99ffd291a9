/*
 * Runs a Facebook insights query and turns the returned entities into output rows. Execute builds
 * RequestParams from the selected columns, WHERE-clause filters, inputs and paging state. It then
 * hands InsightsConnector either to ExecuteForTargets, when targets are known, or to a single
 * ExecuteThrottled run. Results come back through CollectResult, which buffers them in Rows. Run
 * and ProcessRows both defer to WriteRows, which maps row fields to outputs, adds resume
 * parameters and filter options, numbers the rows and honours RowLimit. internalNames must be
 * filled in Execute before WriteRows runs, because it picks output names for values_value_*
 * fields.
 */
using System;

namespace FacebookConnector
{
    internal class FacebookInsights : ReportRequestBase, IRequestHandler, IResponseSink
    {
        /// <summary>
        /// Maps each column's other:internalname extra info to that column's name. Entries are
        /// added on each Execute and never removed.
        /// </summary>
        private CountingMap<string, string> internalNames = new CountingMap<string, string>();

        public string GetDescription()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
            stringBuilder.Append("<mirorel:info                     desc='Performs a FacebookOps operation.'>");
            stringBuilder.Append("<input name='*'               desc='Inputs may vary for various operations.' />");
            stringBuilder.Append("<input name='ID'        desc='An Id representing insight to retrieve.' />");
            stringBuilder.Append("<input name='Target'          desc='An Id representing the target you would like to retrieve insights for. This must be the Id of a " + "Domain, an Application, or a Post made by a Page.' />");
            stringBuilder.Append("<input name='Period'    desc='Length of the period during which the insights were collected.'/> ");
            stringBuilder.Append("<input name='Fromdatetime'    desc='The earliest time for insight data to have been collected.' />");
            stringBuilder.Append("<input name='ToDateTime'      desc='The latest time for insight data to have been collected.' />");
            stringBuilder.Append("<output name='ID'            desc='The unique identifier of the insight.' other:appwizard='true' /> ");
            stringBuilder.Append("<output name='Target'              desc='An Id representing the target you would like to retrieve insights for. This must be the Id of a " + "Domain, an Application, or a Post made by a Page.' />");
            stringBuilder.Append("<output name='Name'          desc='The name of the metric.'/> ");
            stringBuilder.Append("<output name='Period'        desc='Length of the period during which the insights were collected.'/> ");
            stringBuilder.Append("<output name='Description'   desc='Full description of the metric.'/> ");
            stringBuilder.Append("<output name='Values'         desc='Individual data points for the insight returned in an XML aggregate. " + "Only returned when not specifying an Id.'    columnsize='5000'/> ");
            stringBuilder.Append("<output name='EndTime'        desc='The end time associated with the specific value for the insight. " + "Only returned when specifying an Id.'/>");
            stringBuilder.Append("<output name='RowNumber'      desc='The row number of the result.'/>");
            stringBuilder.Append("<output name='Value'          desc='The value valid for the given time.'/>");
            stringBuilder.Append("<output name='Time'           desc='The most recent date this insight data is relevant for.'/>");
            stringBuilder.Append("<output name='*'              desc='Entities may be returned with many values.' />");
            stringBuilder.Append("</mirorel:info>");
            return stringBuilder.ToString();
        }
        public void Execute(IRequestContext mirorelModel)
        {
            Begin(mirorelModel);
            if (AccessTokenHelper.y(Connection))
            {
                AccessTokenHelper.x(Context, Connection, RequestParams);
            }
            LoadColumns();
            // The two date bounds are skipped here because ApplyInputs and the default window
            // below set them.
            for (int i = 0; i < base.Columns.x(); i++)
            {
                string columnName = base.Columns.u(i);
                if (!StringHelper.C(columnName, "ToDateTime") && !StringHelper.C(columnName, "Fromdatetime"))
                {
                    RequestParams.wK(columnName);
                }
            }
            // Columns carrying other:internalname are recorded so that WriteRows sends a
            // values_value_* key equal to that internal name to the column's own name.
            for (int i = 0; i < base.Columns.x(); i++)
            {
                EvdeFen.Sql.ColumnInfo columnInfo = base.Columns.E(i);
                string extraInfo = columnInfo.GetExtraInfo("other:internalname");
                if (!Strings.IsNullOrEmpty(extraInfo))
                {
                    internalNames.k(extraInfo, columnInfo.GetColumnName());
                }
            }
            ResumeParams = Context.iX();
            // Only the exact PseudoColumns value "*=*" copies the resume parameters into
            // RequestParams.
            if (!Strings.IsNullOrEmpty(Connection.GetConnectionProperty("PseudoColumns")) && Connection.GetConnectionProperty("PseudoColumns").Equals("*=*"))
            {
                ReportRequestBase.CopyParameters(ResumeParams, Context, RequestParams);
            }
            CheckAppCredentials(Context, Connection);
            // Filter keys have the form name[op], which ApplyInputs splits at the brackets.
            CountingMap<string, string> filters = Batch.BuildFilters(Query.GetStatement(), Parameters, base.Columns, false);
            ItemList<string> targets = Batch.GetSupportedFilterValues("target");
            string nextPage = mirorelModel.GetInput("rows@next");
            // A rows@next token containing TargetList= replaces the WHERE-clause targets with the
            // comma-separated list after the first '=' of the remaining text. With a NextPage=
            // prefix, the page value runs from offset 9 (the prefix length) to the first ';'. The
            // offset 9 + page length + 1 then steps past the prefix, the value and the separator.
            // Tokens written by WriteRows begin with TargetList=, so they take the else branch
            // with an empty page.
            if (!Strings.IsNullOrEmpty(nextPage) && nextPage.IndexOf("TargetList=") > -1)
            {
                string paging = nextPage;
                if (nextPage.StartsWith("NextPage="))
                {
                    nextPage = StringHelper.u(nextPage, 9, nextPage.IndexOf(';'));
                    paging = StringHelper.V(paging, 9 + nextPage.Length + 1);
                }
                else
                {
                    nextPage = "";
                }
                targets = Strings.Lw(Strings.DN(StringHelper.V(paging, paging.IndexOf('=') + 1), true, ','));
            }
            ApplyInputs(Connection, RequestParams, filters, mirorelModel);
            // A default range is filled only when both bounds are still empty after ApplyInputs;
            // if one bound was given, the other stays empty. The end is the current
            // ProviderDateTime, and the start is that value after j(-30).
            if (Strings.IsNullOrEmpty(RequestParams.GetValue("ToDateTime")) && Strings.IsNullOrEmpty(RequestParams.GetValue("Fromdatetime")))
            {
                ProviderDateTime now = ProviderDateTime.k();
                RequestParams.Set("ToDateTime", "" + now.os());
                now.j(-30);
                RequestParams.Set("Fromdatetime", "" + now.os());
            }
            // Insight names are sent lower-case; WriteRows upper-cases them again on output.
            if (!Strings.IsNullOrEmpty(RequestParams.GetValue("insightname")))
            {
                RequestParams.Set("insightname", RequestParams.GetValue("insightname").ToLower());
            }
            // Insight names from the WHERE clause are lower-cased and joined with commas,
            // replacing the single InsightName set earlier.
            ItemList<string> insightNames = Batch.GetSupportedFilterValues("insightname");
            if (insightNames.H() > 0)
            {
                TextBuilder names = new TextBuilder();
                RecordEnumerator<string> enumerator = insightNames.P();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        names.Append((names.W() > 0 ? "," : "") + enumerator.Current.ToLower());
                    }
                }
                finally
                {
                    if (enumerator != null)
                    {
                        ((IDisposable)enumerator).Dispose();
                    }
                }
                RequestParams.Set("InsightName", names.ToString());
            }
            ActiveRequest = new InsightsConnector();
            try
            {
                // With targets, ExecuteForTargets receives the list, the target key and nextPage,
                // and Execute returns. Otherwise one throttled run fills Rows, and ProcessRows
                // writes them.
                if (targets.H() > 0)
                {
                    ExecuteForTargets(targets, this, false, "target", filters, nextPage);
                    return;
                }
                ExecuteThrottled(this);
                ProcessRows(filters, Batch, false);
            }
            catch (ConnectorException ex)
            {
                // Only ConnectorException is caught and rewrapped; other exceptions propagate
                // unchanged.
                throw new ConnectorException(ex);
            }
        }
        /// <summary>
        /// Both overrides ignore their arguments and write whatever rows are buffered.
        /// </summary>
        protected internal override void Run(bool isAggregating)
        {
            WriteRows();
        }
        protected internal override void ProcessRows(CountingMap<string, string> entityIds, FacebookFilterBuilder operationRestrictions, bool isIncluded)
        {
            WriteRows();
        }
        /// <summary>
        /// When IsApp is non-empty and Strings.xj accepts it, both oauthclientid and
        /// oauthclientsecret must be set. If either is missing, a localized exception is thrown
        /// before any request is made.
        /// </summary>
        private void CheckAppCredentials(IRequestContext model, ConnectionSession config)
        {
            if(!Strings.IsNullOrEmpty(model.GetInput("IsApp")) && Strings.xj(model.GetInput("IsApp"), false))
            {
                if(Strings.IsNullOrEmpty(config.GetConnectionProperty("oauthclientid")) || Strings.IsNullOrEmpty(config.GetConnectionProperty("oauthclientsecret")))
                {
                    throw MessageLocalizer.CreateException("RetrieveInsightsException", "You must be using your own Facebook App to create and retrieve App Insights. Specify the OAuthClientId and OAuthClientSecret connection properties.", new object[0]);
                }
            }
        }
        /// <summary>
        /// Sets InsightName, Period and Target from inputs, then overlays the filters. For the key
        /// endtime[&lt;=], the name is endtime and op is &lt;=, which sets ToDateTime. Equality
        /// filters are set under their own name and also kept in Options, which WriteRows walks for
        /// every row.
        /// </summary>
        private void ApplyInputs(ConnectionSession config, IParameterBag folderInfo, CountingMap<string, string> entityData, IRequestContext model)
        {
            string insightName = model.GetInput("insightname");
            string period = model.GetInput("period");
            RequestParams.Set("InsightName", insightName);
            RequestParams.Set("Period", period);
            RequestParams.Set("Target", model.GetInput("target"));
            // This metric is forced to Period lifetime, but a later Period equality filter in the
            // loop below still overwrites it.
            if (Strings.EqualsIgnoreCase(insightName, "POST_REACTIONS_BY_TYPE_TOTAL"))
            {
                RequestParams.Set("Period", "lifetime");
            }
            KeyCursor cursor = entityData.M();
            while (cursor.wD())
            {
                string key = (string)cursor.wf();
                string value = entityData.H(key);
                string name = StringHelper.u(key, 0, key.IndexOf('['));
                string op = StringHelper.u(key, key.IndexOf('[') + 1, key.IndexOf(']'));
                if (op.Equals("="))
                {
                    base.Options.k(name, value);
                    if (StringHelper.C(name, "InsightName"))
                    {
                        value = value.ToLower();
                    }
                    RequestParams.Set(name, value);
                }
                else if (StringHelper.C(name, "ToDateTime"))
                {
                    RequestParams.Set(name, value);
                }
                else if (StringHelper.C(name, "Fromdatetime"))
                {
                    RequestParams.Set(name, value);
                }
                else if (StringHelper.C(name, "endtime") && (op.Equals("<") || op.Equals("<=")))
                {
                    // Strict and inclusive upper endtime bounds both map to ToDateTime, so the
                    // difference between < and <= is not kept.
                    RequestParams.Set("ToDateTime", value);
                }
                else if (StringHelper.C(name, "endtime") && (op.Equals(">") || op.Equals(">=")))
                {
                    RequestParams.Set("Fromdatetime", value);
                }
            }
        }
        /// <summary>
        /// Writes the buffered rows in order and numbers them from 1. When RowLimit is positive, it
        /// stops once RowNumber reaches it; for example, RowLimit 3 writes rows 1 to 3. A RowLimit
        /// of 0 or less means no cap.
        /// </summary>
        private void WriteRows()
        {
            int rowNumber = 0;
            bool removeUnderscores = Strings.xj(Context.GetInput("removeunderscores"), false);
            for (int i = 0; i < Rows.d(); i++)
            {
                IResultRow row = (IResultRow)Rows.O(i);
                string[] resumeKeys = ResumeParams.iZ();
                for (int j = 0; j < resumeKeys.Length; j++)
                {
                    Context.SetOutput(resumeKeys[j], ResumeParams.GetValue(resumeKeys[j]));
                }
                if (!Strings.IsNullOrEmpty(Target))
                {
                    Context.SetOutput("Target", Target);
                }
                if (!Strings.IsNullOrEmpty(row.k("description")))
                {
                    Context.SetOutput("Description", row.k("description"));
                }
                // A values_value_* key goes out under its mapped column name when internalNames
                // has it. Otherwise it uses the text after the 13-character values_value_ prefix,
                // so values_value_like becomes like, subject to the removeunderscores input.
                ObjectList valueKeys = row.r("values_value_*");
                if (valueKeys.d() > 0)
                {
                    for (int k = 0; k < valueKeys.d(); k++)
                    {
                        string key = (string)valueKeys.V(k);
                        if (internalNames.ContainsKey(key))
                        {
                            Context.SetOutput(internalNames.H(key), row.k(key));
                            continue;
                        }
                        string name = key.Substring(13);
                        if (!Strings.IsNullOrEmpty(name))
                        {
                            if (removeUnderscores)
                            {
                                name = Strings.Dg(name, "_", "");
                            }
                            Context.SetOutput(name, row.k(key));
                        }
                    }
                }
                // Only the first 10 characters, a yyyy-MM-dd date, are parsed; the result is
                // shifted with j(-1) before it is output as EndTime.
                if (!Strings.IsNullOrEmpty(row.k("values_end_time")))
                {
                    string endDate = row.k("values_end_time").Substring(0, 10);
                    ProviderDateTime endTime = ProviderDateTime.q(endDate, "yyyy-MM-dd");
                    endTime.j(-1);
                    Context.SetOutput("EndTime", endTime.id(""));
                }
                if (row.b("time") == 1)
                {
                    Context.SetOutput("Time", row.k("time"));
                }
                if (row.b("values_value") == 1)
                {
                    Context.SetOutput("Value", row.k("values_value"));
                }
                if (row.b("name") == 1)
                {
                    Context.SetOutput("insightname", row.k("name").ToUpper());
                }
                // Equality filter values recorded by ApplyInputs are repeated on every row.
                KeyCursor cursor = base.Options.M();
                while (cursor.wD())
                {
                    string key = (string)cursor.wf();
                    Context.SetOutput(key, base.Options.H(key));
                }
                rowNumber++;
                Context.SetOutput("RowNumber", "" + rowNumber);
                // Only a Nextpage starting with TargetList= becomes rows@next, and Execute parses
                // that token on the next call.
                string nextPage = row.k("Nextpage");
                if (!Strings.IsNullOrEmpty(nextPage) && nextPage.StartsWith("TargetList="))
                {
                    Context.SetOutput("rows@next", nextPage);
                }
                Context.iU();
                if (rowNumber >= RowLimit && RowLimit > 0)
                {
                    break;
                }
            }
        }
        /// <summary>
        /// Each entity is cast to IResultRowSource, and the row from F() is buffered in Rows until
        /// WriteRows runs.
        /// </summary>
        public void CollectResult(IParameterBag entity)
        {
            IResultRow row = ((IResultRowSource)entity).F();
            Rows.Add(row);
        }
    }
}

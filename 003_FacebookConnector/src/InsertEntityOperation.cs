/*
 * Inserts an entity through a relation insert and collects the returned entities as rows. Execute
 * begins on the model, applies a page token when the connection authenticates as a page, loads
 * columns, validates, and then fills Target, overriding it for report schedules and defaulting
 * feed posts to "me". RunRequest is given this object as the sink, so CollectResult receives each
 * returned entity and adds its row to Rows. Run(true) is called whether or not the fields were
 * ready.
 */
using System;

namespace FacebookConnector
{
    internal class InsertEntityOperation : ReportRequestBase, IRequestHandler, IResponseSink
    {
        /// <summary>
        /// Returns a fixed description in which any column name is accepted as an input and the
        /// output carries the new entity's id.
        /// </summary>
        public string GetDescription()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
            stringBuilder.Append("<mirorel:info                     desc='Performas a FacebookOps operation.'>");
            stringBuilder.Append("<input name='*'               desc='There may be many inputs specified for many different column names.' />");
            stringBuilder.Append("<output name='id'             desc='Id of the returned entity.' />");
            stringBuilder.Append("<output name='*'              desc='Entities may be returned with many values.' />");
            stringBuilder.Append("</mirorel:info>");
            return stringBuilder.ToString();
        }
        public void Execute(IRequestContext model)
        {
            Begin(model);
            if (AccessTokenHelper.y(Connection))
            {
                AccessTokenHelper.x(Context, Connection, RequestParams);
            }
            // Columns are loaded and the inputs validated before Target is written into
            // RequestParams, so a missing token or required target throws before any insert is
            // sent.
            LoadColumns();
            ValidateInputs(Context, Connection);
            RequestParams.Set("Target", Target);
            bool isReportSchedule = "adreportschedules".Equals(model.GetInput("relationtype"));
            if (isReportSchedule)
            {
                // Example: relationtype "adreportschedules" with accountid "act_1" sets "target"
                // to "act_1"; an empty accountid has already thrown in ValidateInputs.
                RequestParams.Set("target", model.GetInput("accountid"));
            }
            else
            {
                bool isFeedWithoutTarget = ("feed".Equals(model.GetInput("relationtype")) && Strings.IsNullOrEmpty(Target));
                if (isFeedWithoutTarget)
                {
                    // Only a feed insert with an empty Target is redirected to "me"; a non-empty
                    // Target is kept.
                    RequestParams.Set("Target", "me");
                }
            }
            // When TryPrepareFields returns false, no insert is sent, but Run(true) below still
            // runs.
            bool fieldsReady = TryPrepareFields();
            if (fieldsReady)
            {
                try
                {
                    RunRequest(new RelationInsert(), RequestParams, this);
                }
                catch (ConnectorException ex)
                {
                    // Only a ConnectorException is wrapped in a new one; other exceptions pass up
                    // unchanged.
                    throw new ConnectorException(ex);
                }
            }
            Run(true);
        }
        /// <summary>
        /// The checks run in a fixed order: access token, then required target, then the report
        /// schedule's account id. The first check that fails decides the message.
        /// </summary>
        private void ValidateInputs(IRequestContext mirorelModel, ConnectionSession config)
        {
            bool targetRequired = false;
            string target;
            if (!Strings.IsNullOrEmpty(mirorelModel.GetInput("targetrequired")))
            {
                // The flag is read only when targetrequired is non-empty; otherwise the target
                // stays optional.
                targetRequired = Strings.xj(mirorelModel.GetInput("targetrequired"), false);
            }
            target = AccessTokenHelper.G(mirorelModel, config);
            // The fallback to defaulttarget changes only this local value for the check below; it
            // is not written back, so Execute still sends Target as it was.
            if (Strings.IsNullOrEmpty(target) && !Strings.IsNullOrEmpty(mirorelModel.GetInput("defaulttarget")))
            {
                target = mirorelModel.GetInput("defaulttarget");
            }
            if (Strings.IsNullOrEmpty(AccessTokenHelper.b(config)))
            {
                throw MessageLocalizer.CreateException("InsertOperationException", "The OAuth Access Token must be specified to perform this operation.", new object[0]);
            }
            if (targetRequired && Strings.IsNullOrEmpty(target))
            {
                throw MessageLocalizer.CreateException("InsertOperationException", "A target must be specified to perform this operation.", new object[0]);
            }
            if ("adreportschedules".Equals(mirorelModel.GetInput("relationtype")) && Strings.IsNullOrEmpty(mirorelModel.GetInput("accountid")))
            {
                throw MessageLocalizer.CreateException("InsertOperationException", "You must specify an AdAccountId to schedule a report.", new object[0]);
            }
        }
        public void CollectResult(IParameterBag entity)
        {
            // Each entity is cast to IResultRowSource, so an entity of any other type throws
            // InvalidCastException here.
            IResultRow row = ((IResultRowSource)entity).F();
            Rows.Add(row);
        }
    }
}

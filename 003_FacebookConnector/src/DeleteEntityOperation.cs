/*
 * Deletes one Facebook entity named by the Id input. It uses the unlike request when the queried
 * table is likes and the plain delete request otherwise. Execute runs in a fixed order: Begin,
 * optional access-token handling, validation, request selection, then the request with this object
 * as the sink. Each returned row therefore reaches CollectResult and is added to Rows before
 * Run(true).
 */
using System;

using EvdeFen.Sql;

namespace FacebookConnector 
{
    internal class DeleteEntityOperation : ReportRequestBase, IRequestHandler, IResponseSink {

    public string GetDescription() {
        TextBuilder builder = new TextBuilder();
        builder.Append("<mirorel:info                     desc='Performs a Facebook delete.'>");

        //Inputs
        builder.Append("<input name='Id'      desc='The ID of the entity to delete from Facebook.' />");

        //Outputs
        builder.Append("<output name='id'             desc='Id of the returned entity.' />");
        builder.Append("<output name='*'              desc='Entities may be returned with many values.' />");

        builder.Append("</mirorel:info>");

        string str = builder.ToString();
        return str;
    }

    public void Execute(IRequestContext context) {
        Begin(context);
        // AccessTokenHelper.x runs only when AccessTokenHelper.y returns true for the connection,
        // and it runs before ValidateInputs checks AccessTokenHelper.b.
        bool flag = !AccessTokenHelper.y(Connection);
        if (!flag) {
            AccessTokenHelper.x(Context, Connection, this.RequestParams);
        }
        base.LoadColumns();
        ValidateInputs();
        // ActiveRequest is set here, so this call has to come before RunRequest.
        LoadColumns();
        this.RequestParams.Set("ID", Context.GetInput("Id"));
        try {
            this.RunRequest(ActiveRequest, this.RequestParams, this);
        } catch (ConnectorException ex) {
            throw new ConnectorException((global::System.Exception)ex);
        }
        Run(true);
    }
    private void ValidateInputs() {
        string V = "";
        bool flag = Strings.IsNullOrEmpty(Context.GetInput("targetrequired"));
        if (!flag) {
            V = Context.GetInput("targetrequired");
        }
        flag = !Strings.IsNullOrEmpty(AccessTokenHelper.b(Connection));
        if (!flag) {
            throw MessageLocalizer.CreateException("OperationException", "The OAuth Access Token must be specified to perform this operation.", new object[0]);
        }
        // The target check applies only when the targetrequired input is exactly "true"
        // (case-sensitive); any other value, or none, lets an empty Target pass.
        flag = !V.Equals("true") || !Strings.IsNullOrEmpty(Target);
        if (!flag) {
            throw MessageLocalizer.CreateException("OperationException", "A target must be specified to perform this operation.", new object[0]);
        }
    }
    public void LoadColumns() {
        bool flag = !Query.GetStatement().GetTableName().ToLower().Equals("likes");
        if (!flag) {
            ActiveRequest = new UnlikeOperation();
        } else {
            ActiveRequest = new DeleteOperation();
        }
    }
    public void CollectResult(IParameterBag row) {
        // The row must be an IResultRowSource, or the cast throws InvalidCastException; whatever F
        // returns is what lands in Rows.
        IResultRow hd = ((IResultRowSource)row).F();
        this.Rows.Add((object)hd);
    }
 }
}

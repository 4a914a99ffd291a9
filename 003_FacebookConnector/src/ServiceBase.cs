namespace FacebookConnector
{
    /// <summary>
    /// AcceptRows takes a typed column list instead of a context.
    /// </summary>
    internal interface ServiceBase
    {
        void Accept(ActionContext context);
        void AcceptRows(ColumnList<ColumnInfo> rows);
    }
}

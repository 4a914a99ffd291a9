namespace FacebookConnector
{
    /// <summary>
    /// AcceptRows takes a typed column list instead of a context.
    /// </summary>
    internal interface ServiceBase
    {
        void Accept(ActionContext context);
        void AcceptRows(ColumnList<ColumnInfo> rows);
        /// <summary>
        /// The JSON converter hands a row on as e (Accept) and a batch as d (AcceptRows).
        /// </summary>
        void e(ActionContext context);
        void d(ColumnList<ColumnInfo> rows);
    }
}

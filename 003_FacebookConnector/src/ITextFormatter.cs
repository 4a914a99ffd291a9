namespace FacebookConnector
{
    /// <summary>
    /// Formats rows with or without a string array, and supplies header and footer text.
    /// </summary>
    internal interface ITextFormatter
    {
        string Format(ColumnInfo item, string[] strArr);
        string Format(ColumnInfo item);
        string GetHeader();
        string GetFooter();
    }
}

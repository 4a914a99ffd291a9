namespace FacebookConnector
{
    /// <summary>
    /// Formats a row with a string array, like ITextFormatter, and separately returns text.
    /// </summary>
    internal interface IExpressionFormatter
    {
        string Format(ColumnInfo item, string[] strArr);
        string GetText();
    }
}

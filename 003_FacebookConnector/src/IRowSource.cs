namespace FacebookConnector
{
    /// <summary>
    /// Named row source exposing an accessor, state, a column map, text, an emptiness check and
    /// string value lookup.
    /// </summary>
    internal interface IRowSource
    {
        string GetName();
        IRowAccessor GetAccessor();
        IRowState GetState();
        IColumnMap GetColumnMap();
        string GetText();
        bool IsEmpty();
        bool HasValue(string str);
        string GetValue(string str);
    }
}

namespace FacebookConnector
{
    /// <summary>
    /// Supplies a string array and reports whether it is sorted.
    /// </summary>
    internal interface IStringListSource
    {
        string[] GetItems();
        bool IsSorted();
    }
}

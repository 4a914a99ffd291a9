namespace FacebookConnector
{
    /// <summary>
    /// Builds a key string from two string arrays, or with no arguments.
    /// </summary>
    internal interface IKeyBuilder
    {
        string BuildKey(string[] strArr, string[] strArr2);

        string BuildKey();
    }
}

namespace FacebookConnector
{
    /// <summary>
    /// Service context contract: load and register entries, call with a string plus string arrays,
    /// a row or a string, and get or set named rows.
    /// </summary>
    internal interface ServiceContext
    {
        void Load(string str);
        void Register(string str, string str2, string str3);

        string Call(string str, string[] strArr, string[] strArr2);
        string Call(string str, ColumnInfo input, string[] strArr);
        string Call(string str, string str2, string[] strArr);
        ColumnInfo GetItem(string str);
        void SetItem(string str, ColumnInfo item);
    }
}

/*
 * Accessor for a row's request details: open state, names, attributes, paths, headers, method,
 * content type, query, parameters, body, host, key, version, a ByteStream, cookies, multi-valued
 * fields, environment entries, user and address. SetBody is its only setter.
 */
namespace FacebookConnector
{
    internal interface IRowAccessor
    {
        bool IsOpen();
        bool Contains(string str);
        string GetName();
        string[] GetNames();
        string GetAttribute(string str);
        string GetPath();
        string[] GetPaths();
        string GetHeader(string str);
        string GetMethod();
        string GetContentType();
        string GetQuery();
        string GetParameter(string str);
        string[] GetParameterNames();
        int GetCount();
        string GetBody();
        string GetHost();
        string GetKey();
        string GetVersion();
        ByteStream GetStream();
        string GetCookie(string str);
        string[] GetCookieNames();
        string[] GetValues(string str);
        string GetField(string str);
        string GetEnvironment(string str);
        string[] GetFieldNames();
        string[] GetHeaderNames();
        string GetUser();
        string GetAddress();
        void SetBody(string str);
    }
}

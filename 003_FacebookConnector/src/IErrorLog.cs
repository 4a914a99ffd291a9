using System;

namespace FacebookConnector
{
    /// <summary>
    /// Error log accepting an exception, one string, or two strings.
    /// </summary>
    internal interface IErrorLog
    {
        void Log(Exception exception);
        void Log(string str);
        void Log(string str, string str2);
    }
}

/*
 * Converts strings with or without a second argument, and lists names and a default.
 */
using System;

namespace FacebookConnector
{
    internal interface IStringConverter
    {
        string Convert(string str);
        string Convert(string str, string str2);
        string[] GetNames();
        string GetDefault();
    }
}

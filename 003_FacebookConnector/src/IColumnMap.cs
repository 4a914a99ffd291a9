/*
 * String-to-string map contract offering key listing, lookup and assignment.
 */
namespace FacebookConnector
{
    internal interface IColumnMap
    {
        string[] GetKeys();
        string Get(string str);
        void Set(string str, string str2);
    }
}

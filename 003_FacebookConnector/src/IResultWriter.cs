/*
 * Connection listener that also accepts string pairs through SetValue.
 */
namespace FacebookConnector
{
    internal interface IResultWriter : IConnectionListener
    {
        void SetValue(string str, string str2);
    }
}

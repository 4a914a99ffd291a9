/*
 * Single Report call that receives a whole ElementList at once.
 */
namespace FacebookConnector
{
    internal interface IErrorSink
    {
        void Report(ElementList elements);
    }
}

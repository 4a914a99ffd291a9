/*
 * Sink accepting raw bytes, text and int status codes, plus Begin and End calls taking a string.
 */
namespace FacebookConnector
{
    internal interface IChunkSink
    {
        void Write(byte[] bArr);
        void WriteText(string str);
        void WriteStatus(int i, string str);
        void Begin(string str);
        void End(string str);
    }
}

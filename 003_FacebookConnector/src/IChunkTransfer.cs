/*
 * Transfer contract whose two Send overloads, SendHeader, SendStatus and Complete have the same
 * parameter lists as IChunkWriter's WriteChunk, WriteHeader, WriteStatus and WriteEnd.
 */
namespace FacebookConnector
{
    internal interface IChunkTransfer
    {
        void Send(byte[] bArr, string str, string str2, string str3, int i, int i2);
        void Send(byte[] bArr, string str, string str2, string str3, bool z);
        void SendHeader(string str, int i, string str2, int i2);
        void SendStatus(int i, string str);
        void Complete(string str);
    }
}

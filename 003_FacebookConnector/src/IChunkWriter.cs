/*
 * Chunk output contract: byte chunks with three strings and either two ints or a flag, plus
 * status, header and end calls matching IChunkTransfer.
 */
namespace FacebookConnector
{
    internal interface IChunkWriter
    {
        void WriteChunk(byte[] bArr, string str, string str2, string str3, int i, int i2);
        void WriteChunk(byte[] bArr, string str, string str2, string str3, bool z);
        void WriteStatus(int i, string str);
        void WriteHeader(string str, int i, string str2, int i2);
        void WriteEnd(string str);
    }
}

/*
 * Buffer contract combining reads, a five-int Copy, whole-array writes, a ProviderException error
 * setter, blocking mode, Reset and Close.
 */
namespace FacebookConnector
{
    internal interface IBufferReader
    {
        int Read(byte[] bArr, int i, int i2);
        void Copy(byte[] bArr, int i, int i2, int i3, int i4);
        void Write(byte[] bArr);
        void SetError(ProviderException error);
        void Reset();
        void SetBlocking(bool z);
        void Close();
    }
}

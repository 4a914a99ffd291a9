/*
 * Read fills a caller buffer given two ints; ToArray and GetLength expose content and size.
 */
namespace FacebookConnector
{
    internal interface IBlobReader
    {
        void Read(byte[] bArr, int i, int i2);
        byte[] ToArray();
        long GetLength();
    }
}

/*
 * Write takes a caller buffer and two ints; ToArray and GetLength expose content and size.
 */
namespace FacebookConnector
{
    internal interface IBlobStream
    {
        void Write(byte[] bArr, int i, int i2);
        byte[] ToArray();
        long GetLength();
    }
}

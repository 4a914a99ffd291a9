/*
 * Single-method sink that writes part of a byte array selected by two ints.
 */
namespace FacebookConnector
{
    internal interface IBufferWriter
    {
        void Write(byte[] bArr, int i, int i2);
    }
}

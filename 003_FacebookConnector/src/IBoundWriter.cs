/*
 * Writer contract with string, bool-array and byte-array Write overloads, start and end markers
 * taking a string, int and string, and Flush.
 */
namespace FacebookConnector
{
    internal interface IBoundWriter
    {
        void Write(string str, int i, string str2);
        void Write(string str, int i, bool[] zArr);
        void Write(string str, byte[] bArr, bool z);
        void WriteStart(string str, int i, string str2);
        void WriteEnd(string str, int i, string str2);
        void Flush(string str);
    }
}

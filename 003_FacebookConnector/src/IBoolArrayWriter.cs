/*
 * Writer contract mixing string, bool-array and byte payloads with block writes and attributes;
 * its first six members have the same signatures as IBoundWriter, though it does not inherit it.
 */
namespace FacebookConnector
{
    internal interface IBoolArrayWriter
    {
        void Write(string str, int i, string str2);
        void Write(string str, int i, bool[] zArr);
        void Write(string str, byte[] bArr, bool z);
        void WriteStart(string str, int i, string str2);
        void WriteEnd(string str, int i, string str2);
        void Flush(string str);
        void WriteBlock(string str, byte[] bArr, string str2, string str3, string str4, bool[] zArr);
        void WriteAttribute(string str, string str2);
    }
}

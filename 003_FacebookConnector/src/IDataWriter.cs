/*
 * Writer contract for bytes, int-tagged text, headers, status, errors, attributes, comments, flag
 * arrays and connection details, with Begin and a trailer; it overlaps ICommandWriter and
 * IStreamWriter but extends neither.
 */
namespace FacebookConnector
{
    internal interface IDataWriter
    {
        void Write(byte[] bArr);
        void Write(int i, string str);
        void WriteHeader(string str, int i, string str2);
        void WriteStatus(int i, string str);
        void WriteText(string str);
        void WriteError(int i, string str);
        void WriteAttribute(string str, string str2);
        void WriteComment(string str);
        void WriteFlags(string str, bool[] zArr);
        void WriteConnection(string str, string str2, string str3, string str4, string str5, bool z);
        void Begin(string str);
        void WriteTrailer(string str, int i, string str2);
    }
}

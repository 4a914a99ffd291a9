/*
 * Command output contract covering int-coded status, error and log lines, headers, attributes,
 * flag arrays, connection details as five strings and a flag, a trailer, raw bytes, text, comments
 * and an End call.
 */
namespace FacebookConnector
{
    internal interface ICommandWriter
    {
        void WriteStatus(int i, string str);
        void WriteHeader(string str, int i, string str2);
        void WriteError(int i, string str);
        void WriteLog(int i, string str);
        void WriteAttribute(string str, string str2);
        void WriteFlags(string str, bool[] zArr);
        void WriteConnection(string str, string str2, string str3, string str4, string str5, bool z);
        void WriteTrailer(string str, int i, string str2);
        void Write(byte[] bArr);
        void WriteText(string str);
        void WriteComment(string str);
        void End(string str);
    }
}

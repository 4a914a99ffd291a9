/*
 * Stream output contract for bytes, status, headers, errors, text, logs, attributes, comments,
 * flags, connection details and certificate data, with Begin, End and a trailer; WriteCertificate
 * matches IConnectionListener's byte-based OnConnected.
 */
namespace FacebookConnector
{
    internal interface IStreamWriter
    {
        void Write(byte[] bArr);
        void WriteStatus(int i, string str);
        void WriteHeader(string str, int i, string str2);
        void WriteError(int i, string str);
        void WriteText(string str);
        void WriteLog(int i, string str);
        void WriteAttribute(string str, string str2);
        void WriteComment(string str);
        void WriteFlags(string str, bool[] zArr);
        void WriteConnection(string str, string str2, string str3, string str4, string str5, bool z);
        void WriteCertificate(byte[] bArr, string str, string str2, string str3, bool[] zArr);
        void Begin(string str);
        void End(string str);
        void WriteTrailer(string str, int i, string str2);
    }
}

/*
 * Event callback contract for a connection: status, header, error, log and progress notices,
 * redirects, certificate flags, two OnConnected forms, disconnect, transfer counts and data
 * blocks; IResultWriter extends it.
 */
namespace FacebookConnector
{
    internal interface IConnectionListener
    {
        void OnStatus(int i, string str);
        void OnHeader(string str, int i, string str2);
        void OnError(int i, string str);
        void OnProgress(int i);
        void OnLog(int i, string str);
        void OnRedirect(string str, string str2);
        void OnCertificate(string str, bool[] zArr);
        void OnConnected(string str, string str2, string str3, string str4, string str5, bool z);
        /// <summary>
        /// This OnConnected overload takes bytes, three strings and flags, the same parameters as
        /// IStreamWriter.WriteCertificate.
        /// </summary>
        void OnConnected(byte[] bArr, string str, string str2, string str3, bool[] zArr);
        void OnDisconnected(string str);
        void OnTransfer(int i);
        void OnStartTransfer(string str, int i, string str2);
        void OnData(int i, long j, int i2, byte[] bArr);
    }
}

namespace FacebookConnector
{
    /// <summary>
    /// Low-level writer for status, header, error and log lines, byte payloads with a flag, and
    /// Flush.
    /// </summary>
    internal interface IRawWriter
    {
        void WriteStatus(int i, string str);
        void WriteHeader(string str, int i, string str2);
        void Write(byte[] bArr, bool z);
        void WriteError(int i, string str);
        void WriteLog(int i, string str);
        void Flush();
    }
}

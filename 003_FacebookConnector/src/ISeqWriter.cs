namespace FacebookConnector
{
    /// <summary>
    /// Sequenced writer contract whose Begin and End each take an int, with status, header, error,
    /// log, attribute, flag, connection, trailer and data writes; WriteData matches
    /// IConnectionListener.OnData's parameters.
    /// </summary>
    internal interface ISeqWriter
    {
        void WriteStatus(int i, string str);
        void WriteHeader(string str, int i, string str2);
        void WriteError(int i, string str);
        void Begin(int i);
        void WriteLog(int i, string str);
        void WriteAttribute(string str, string str2);
        void WriteFlags(string str, bool[] zArr);
        void WriteConnection(string str, string str2, string str3, string str4, string str5, bool z);
        void WriteTrailer(string str, int i, string str2);
        void End(int i);
        void WriteData(int i, long j, int i2, byte[] bArr);
    }
}

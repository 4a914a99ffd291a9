namespace FacebookConnector
{
    /// <summary>
    /// Same member list as IPathWriter but a separate type, so implementing one does not make a
    /// class usable as the other.
    /// </summary>
    internal interface IRecordStringWriter
    {
        void Write(byte[] bArr);
        void WriteText(string str);
        void WriteElement(string str, string str2, string str3, bool z);
        void WriteName(string str);
        void WriteValue(int i, string str);
        void WriteList(string str, string[] strArr);
        void WriteComment(string str);
        void WriteRaw(string str);
        void WriteEnd(string str);
        void WriteAttribute(string str, string str2);
        void WriteNode(string str, string str2, string str3, bool z);
        void WritePair(string str, string str2);
    }
}

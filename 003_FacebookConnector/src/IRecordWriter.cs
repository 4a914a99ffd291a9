namespace FacebookConnector
{
    /// <summary>
    /// Record writer contract with overloaded WriteValue, WriteText, WriteName and WriteComment,
    /// plus attributes and elements taking three strings and a flag, raw text and end markers;
    /// unlike IPathWriter it has no byte write.
    /// </summary>
    internal interface IRecordWriter
    {
        void WriteValue(string str);
        void WriteText(string str);
        void WriteAttribute(string str, string str2, string str3, bool z);
        void WriteName(string str);
        void WriteValue(int i, string str);
        void WriteText(string str, string[] strArr);
        void WriteComment(string str);
        void WriteRaw(string str);
        void WriteEnd(string str);
        void WriteName(string str, string str2);
        void WriteElement(string str, string str2, string str3, bool z);
        void WriteComment(string str, string str2);
    }
}

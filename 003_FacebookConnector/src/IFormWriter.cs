namespace FacebookConnector
{
    /// <summary>
    /// Form writer contract: a text field, or a file given as bytes with three strings and flags.
    /// </summary>
    internal interface IFormWriter
    {
        void WriteField(string str);
        void WriteFile(byte[] bArr, string str, string str2, string str3, bool[] zArr);
    }
}

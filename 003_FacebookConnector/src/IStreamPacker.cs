namespace FacebookConnector
{
    /// <summary>
    /// Packs bytes with four strings and flags; SetEntry assigns a string pair.
    /// </summary>
    internal interface IStreamPacker
    {
        void Pack(string str, byte[] bArr, string str2, string str3, string str4, bool[] zArr);
        void SetEntry(string str, string str2);
    }
}

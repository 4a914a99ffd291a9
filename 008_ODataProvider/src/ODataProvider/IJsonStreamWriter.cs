namespace ODataProvider {
    /// <summary>
    /// Writes index, header and name entries; Reset clears the writer's state.
    /// </summary>
    internal interface IJsonStreamWriter : I {
        void WriteIndex(int index, string name);
        void WriteInline(string name, int index, string value);
        void WriteBinary(byte[] data, bool flag);
        void WriteHeaderEntry(int index, string name);
        void WriteQuotedName(int index, string name);
        void Reset();
    }
}

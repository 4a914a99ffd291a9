/*
 * Declares a keyed store surface: reads by string key return bytes, oIN arrays, text or a name,
 * and ContainsKey and DeleteKey sit alongside them. Tables of type ovm open from either a byte
 * array or a string, and CreateReader and CreateWriter return oeI and oej values by name.
 * WriteRecord and AppendRecord share one ten-parameter signature, and GetPosition returns the
 * IntPtr type that Seek takes.
 */
using System;

namespace ODataProvider {
    internal interface IJsonDocumentStore {
        void WriteRecord(string name, int index, int offset, int length, oIN schema, ovm table, EventQueue events, string path, int flags, string value);
        void RemoveDocument(ohr column);
        void DeleteKey(string key);
        ovm OpenTable(string name, byte[] data);
        ovm OpenTable(string name, string text);
        byte[] ReadBytes(string key);
        oIN[] GetTokens(string key);
        IntPtr GetPosition();
        int GetLength();
        string ReadText(string key, string defaultValue);
        bool ContainsKey(string key);
        string ReadName(string key);
        oeI CreateReader(string name, string mode);
        string WriteBytes(string name, byte[] data);
        oej CreateWriter(string name, byte[] data);
        void AppendText(string name, string text, string encoding, int flags);
        void AppendBytes(byte[] data, string name, string encoding, int flags);
        void AppendRecord(string name, int index, int offset, int length, oIN schema, ovm table, EventQueue events, string path, int flags, string value);
        void WriteBlock(int index, byte[] data, string name);
        void Flush();
        void Seek(IntPtr position);
        string ReadBlock(byte[] buffer, long position, int offset, int count, string encoding);
    }
}

/*
 * Extends olj with void writes keyed by index, name, level or flags. BeginLevel and EndLevel take
 * an int level, and WriteMapping takes five strings and then a bool, so callers must keep the
 * argument order.
 */
namespace ODataProvider {
    internal interface IJsonPathWriter : olj {
        void WritePath(int index, string path);
        void WriteSegment(string name, int index, string value);
        void BeginLevel(int level, string name);
        void SetPathIndex(int index);
        void WriteName(int index, string name);
        void WriteTypedName(string name, string type);
        void WriteQualified(int index, string prefix, string name);
        void WriteFlagList(string name, bool[] flags);
        void WriteMapping(string source, string target, string type, string format, string value, bool flag);
        void WriteCount(string name, int count, string value);
        void EndLevel(int level);
        void WriteBinary(int index, long position, int length, byte[] data);
    }
}

/*
 * Declares twelve void methods, half of them taking one string. WriteEntry and WriteDetail share a
 * signature of three strings and a bool, WriteList takes a string array, and WriteIndexedName
 * takes an int index.
 */
namespace ODataProvider {
    internal interface IJsonNameWriter {
        void WriteStart(string name);
        void WriteEnd(string name);
        void WriteEntry(string name, string type, string value, bool flag);
        void WriteBegin(string name);
        void WriteIndexedName(int index, string name);
        void WriteList(string name, string[] values);
        void WriteKey(string key);
        void WriteFinish(string name);
        void WriteTerminator(string name);
        void WriteSeparated(string name, string separator);
        void WriteDetail(string name, string type, string value, bool flag);
        void WriteMember(string name, string value);
    }
}

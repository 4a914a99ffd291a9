/*
 * Declares reads into byte buffers, where ReadBuffer returns an int, plus skip and ranged reads
 * and object reads through ReadValue and PeekValue. It also declares HasMore and a run of void
 * setters for an IJsonByteSink, oIN, ovj, olj and plain values, ending with Rewind and SetCompact.
 */
namespace ODataProvider {
    internal interface IJsonTokenReader {
        bool HasMore();
        int ReadBuffer(byte[] buffer, int offset, int count);
        void SkipBuffer(byte[] buffer, int offset, int count);
        void ReadRange(byte[] buffer, int offset, int count, int start);
        object ReadValue();
        object PeekValue();
        void SetSink(IJsonByteSink sink);
        void SetName(string name);
        void SetPath(string path);
        void SetFlag(bool flag);
        void SetToken(oIN token);
        void SetObject(object value);
        void SetDepth(int depth);
        void SetVisitor(ovj visitor);
        void SetStrict(bool strict);
        void SetLenient(bool lenient);
        void SetTarget(olj target);
        void Rewind();
        void SetCompact(bool compact);
    }
}

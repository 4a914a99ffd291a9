/*
 * Declares a broad accessor contract: get/set pairs for an object value, text, bytes, a long
 * offset, several int sizes and many bool flags. Buffer operations follow that append, copy, load,
 * write at a position and flush, and an IJsonTokenReader and ErrorFormatter instances can be
 * attached. Every member is a method; no properties are declared.
 */
namespace ODataProvider {
    internal interface IJsonValueAccessor {
        object GetValue();
        void SetValue(object value);
        string GetText();
        void SetText(string text);
        int GetLength();
        void SetLength(int length);
        string GetName();
        void SetName(string name);
        int GetPrecision();
        void SetPrecision(int precision);
        /// <summary>
        /// IsNull is the only Is flag with no setter, so nothing in this contract sets it directly.
        /// </summary>
        bool IsNull();
        bool IsDefault();
        void SetDefault(bool value);
        bool IsReadOnly();
        void SetReadOnly(bool value);
        /// <summary>
        /// Offset is the only long-valued pair; length, size, start, end, count and position are
        /// all int.
        /// </summary>
        long GetOffset();
        void SetOffset(long offset);
        bool IsModified();
        void SetModified(bool value);
        bool IsEncrypted();
        void SetEncrypted(bool value);
        bool IsCompressed();
        void SetCompressed(bool value);
        int GetScale();
        void SetScale(int scale);
        bool IsKey();
        void SetKey(bool value);
        int GetOrdinal();
        void SetOrdinal(int ordinal);
        bool IsHidden();
        void SetHidden(bool value);
        bool IsArray();
        void SetArray(bool value);
        int GetSize();
        void SetSize(int size);
        bool IsQuoted();
        void SetQuoted(bool value);
        bool IsEscaped();
        void SetEscaped(bool value);
        bool IsPending();
        void SetPending(bool value);
        int GetFlags();
        void SetFlags(int flags);
        int GetKind();
        void SetKind(int kind);
        int GetStart();
        void SetStart(int start);
        int GetEnd();
        void SetEnd(int end);
        byte[] GetBytes();
        void SetBytes(byte[] data);
        int GetCount();
        void SetCount(int count);
        bool IsFirst();
        void SetFirst(bool value);
        bool IsLast();
        void SetLast(bool value);
        bool IsValid();
        void SetValid(bool value);
        bool IsComplete();
        void SetComplete(bool value);
        bool IsBinary();
        void SetBinary(bool value);
        void Clear();
        /// <summary>
        /// SetClosed and SetState have no matching getters.
        /// </summary>
        void SetClosed(bool value);
        void SetState(bool first, bool second);
        void AppendBytes(byte[] data);
        void AppendRange(byte[] data, int offset, int count);
        /// <summary>
        /// CopyRange adds a position to the offset and count that AppendRange takes.
        /// </summary>
        void CopyRange(byte[] data, int offset, int count, int position);
        int GetPosition();
        void Load(byte[] data);
        void Reset();
        /// <summary>
        /// SetReader and GetReader are the only pair here that carries an interface type.
        /// </summary>
        void SetReader(IJsonTokenReader reader);
        IJsonTokenReader GetReader();
        void Release();
        /// <summary>
        /// ErrorFormatter instances can be set, added and removed, but none of them can be read
        /// back through this contract.
        /// </summary>
        void SetFormatter(ErrorFormatter formatter);
        void AddFormatter(ErrorFormatter formatter);
        void WriteBytes(byte[] data, bool flush);
        void RemoveFormatter(ErrorFormatter formatter);
        void Flush();
        void WriteAt(int position, byte[] data);
    }
}

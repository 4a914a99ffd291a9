/*
 * Declares a wide field contract made mostly of paired getters and setters for an object, text, a
 * label, int sizes and many boolean states. It also carries byte-writing and lifecycle calls.
 * AttachBuilder takes an IStatementBuilder and GetWriter returns one, which ties this accessor to
 * the builder declared with the connection interfaces. Bind, Unbind and Link each take a
 * ClientException.
 */
namespace SharePointProvider

{
    internal interface IFieldAccessor

    {

        object GetObject();


        void SetObject(object p0);


        string GetText();


        void SetText(string p0);


        int GetCount();


        void SetCount(int p0);


        string GetLabel();


        void SetLabel(string p0);


        int GetOrdinal();


        void SetOrdinal(int p0);


        bool IsActive();


        bool IsVisible();


        void SetActive(bool p0);


        bool IsLocked();


        void SetLocked(bool p0);


        /// <summary>
        /// GetTotal and SetTotal use long, while every other numeric accessor here uses int, so
        /// totals past int range fit only in this pair.
        /// </summary>
        long GetTotal();


        void SetTotal(long p0);


        bool IsDirty();


        void SetDirty(bool p0);


        bool IsHidden();


        void SetHidden(bool p0);


        bool IsReadOnly();


        void SetReadOnly(bool p0);


        int GetWidth();


        void SetWidth(int p0);


        bool IsOpen();


        void SetOpen(bool p0);


        int GetHeight();


        void SetHeight(int p0);


        bool IsSelected();


        void SetSelected(bool p0);


        bool IsExpanded();


        void SetExpanded(bool p0);


        int GetDepth();


        void SetDepth(int p0);


        bool IsChecked();


        void SetChecked(bool p0);


        bool IsPinned();


        void SetPinned(bool p0);


        bool IsMarked();


        void SetMarked(bool p0);


        int GetLevel();


        void SetLevel(int p0);


        int GetPriority();


        void SetPriority(int p0);


        int GetRank();


        void SetRank(int p0);


        int GetSize();


        void SetSize(int p0);


        byte[] GetBytes();


        void SetBytes(byte[] p0);


        int GetOffset();


        void SetOffset(int p0);


        bool IsSealed();


        void SetSealed(bool p0);


        bool IsCompressed();


        void SetCompressed(bool p0);


        bool IsEncrypted();


        void SetEncrypted(bool p0);


        bool IsSigned();


        void SetSigned(bool p0);


        void Reset();


        void SetFlagged(bool p0);


        /// <summary>
        /// SetPair sets two booleans in one call, and the signature alone does not tie them to any
        /// of the named flags.
        /// </summary>
        void SetPair(bool p0, bool p1);


        /// <summary>
        /// WriteBytes, WriteRange and WriteBlock take a byte array with zero, two or three unnamed
        /// ints. Which int is an offset, a length or something else is fixed by the implementing
        /// class, so check that class before passing values.
        /// </summary>
        void WriteBytes(byte[] p0);


        void WriteRange(byte[] p0, int p1, int p2);


        void WriteBlock(byte[] p0, int p1, int p2, int p3);


        int GetStatus();


        void LoadBytes(byte[] p0);


        void Clear();


        /// <summary>
        /// The IStatementBuilder given here has a Wire method that takes an IByteStream, which
        /// links this accessor's builder to a byte stream.
        /// </summary>
        void AttachBuilder(IStatementBuilder p0);


        IStatementBuilder GetWriter();


        void Flush();


        /// <summary>
        /// Bind, Unbind and Link share one ClientException parameter shape, as does
        /// IByteStream.Accept.
        /// </summary>
        void Bind(ClientException p0);


        void Unbind(ClientException p0);


        void WriteFlagged(byte[] p0, bool p1);


        void Link(ClientException p0);


        void Close();


        void WriteIndexed(int p0, byte[] p1);


    }
}

/*
 * Declares output contracts. IStreamWriter extends IDownloadEvents with writes of ints, strings,
 * keys, bit arrays, rows, longs and tags. IIndexWriter, IBufferWriter and IOrdinalWriter each
 * write one or two kinds of value. IPathOperations groups string-based file and folder calls, and
 * IMessageWriter covers begin and commit steps plus logs, traces and warnings.
 */
namespace SharePointProvider

{
    /// <summary>
    /// Because it extends IDownloadEvents, an IStreamWriter can be passed to
    /// IStatementBuilder.SetListener.
    /// </summary>
    internal interface IStreamWriter : IDownloadEvents

    {


        void WriteInt(
   int p0,
   string p1);


        void WriteKey(
   string p0,
   int p1,
   string p2);


        void WriteFlag(
   int p0,
   string p1);


        void WriteString(
   string p0,
   string p1);


        /// <summary>
        /// WriteBits takes a bool array of any length; the signature fixes none.
        /// </summary>
        void WriteBits(
   string p0,
   bool[] p1);


        /// <summary>
        /// WriteRow takes five strings and then a bool. A swapped string still compiles, so follow
        /// the implementing class's order.
        /// </summary>
        void WriteRow(
   string p0,
   string p1,
   string p2,
   string p3,
   string p4,
   bool p5);


        void WriteNumbered(
   string p0,
   int p1,
   string p2);


        void WriteCount(int p0);


        void WriteLong(
   int p0,
   long p1,
   int p2);


        void WriteIndex(int p0);


        void WriteName(
   int p0,
   string p1);


        void WriteTag(
   int p0,
   string p1,
   string p2);


    }


    internal interface IIndexWriter

    {

        void WriteDetail(
   int p0,
   string p1);


        void WriteMarker(int p0);


    }


    internal interface IBufferWriter

    {

        /// <summary>
        /// WriteBuffer has the same byte-array, int, int shape as IStatementBuilder.WriteChunk.
        /// </summary>
        void WriteBuffer(byte[] p0, int p1, int p2);


    }


    internal interface IOrdinalWriter

    {

        void WriteOrdinal(string p0, int p1);


    }


    internal interface IPathOperations

    {

        void DeleteFile(string p0);


        void CreateFolder(string p0);


        /// <summary>
        /// CopyPath and SaveFile both take three strings and then a bool, so the same care with
        /// positional strings applies.
        /// </summary>
        void CopyPath(
   string p0,
   string p1,
   string p2,
   bool p3);


        void MovePath(string p0);


        void RenameIndexed(int p0, string p1);


        void Archive(string p0, string[] p1);


        void OpenFile(string p0);


        void CloseFile(string p0);


        void FlushFile(string p0);


        void AppendText(
   string p0,
   string p1);


        void SaveFile(
   string p0,
   string p1,
   string p2,
   bool p3);


        void LoadFile(
   string p0,
   string p1);


    }


    internal interface IMessageWriter

    {

        /// <summary>
        /// Begin and Commit each take a single string.
        /// </summary>
        void Begin(string p0);


        void Commit(string p0);


        void Log(int p0, string p1);


        void Trace(string p0);


        void Warn(string p0);


    }
}

/*
 * Declares the lower-level connection layer. In IConnection, Execute and Insert take ten
 * parameters, strings key blob and text access and record listing, and an nint comes from
 * GetHandle and goes back through Release. IStatementBuilder moves byte chunks, takes settings and
 * listeners, and is wired to an IByteStream. IByteStream, IEventWriter and IBlockReader cover raw
 * byte reads and frame writes, event and timestamp writes, and block reads that report a long
 * position.
 */
using System;
using EvdeFen.Sql;
using System.Transactions;
namespace SharePointProvider

{
    internal interface IByteStream

    {

        int ReadBytes(byte[] p0, int p1, int p2);


        void WriteFrame(
   byte[] p0,
   int p1,
   int p2,
   int p3,
   int p4);


        void Append(byte[] p0);


        /// <summary>
        /// Accept takes a ClientException, the same parameter type as IFieldAccessor's Bind, Unbind
        /// and Link.
        /// </summary>
        void Accept(ClientException p0);


        void Rewind();


        void SetStreaming(bool p0);


        void Finish();


    }


    internal interface IEventWriter

    {

        void WriteEvent(int p0, string p1);


        void WriteTimestamp(long p0, int p1);


    }


    internal interface IConnection

    {

        /// <summary>
        /// Execute and Insert have the same ten-parameter signature. Its three strings and three
        /// ints can be swapped by mistake and still compile, so keep argument order identical
        /// between the two calls.
        /// </summary>
        void Execute(
   string p0,
   int p1,
   long p2,
   int p3,
   IDataSourceRef p4,
   IValueReference p5,
   ListFieldCollection p6,
   string p7,
   int p8,
   string p9);


        void Register(IRegistration p0);


        void Disconnect(string p0);


        IValueReference OpenBlob(string p0, byte[] p1);


        IValueReference OpenText(string p0, string p1);


        byte[] ReadBlob(string p0);


        IDataSourceRef[] ListRecords(string p0);


        /// <summary>
        /// GetHandle returns a native-sized integer (nint), and Release takes the same type.
        /// </summary>
        nint GetHandle();


        int GetVersion();


        string ResolveName(string p0, string p1);


        bool HasItem(string p0);


        string Unescape(string p0);


        IRecordReader Prepare(string p0, string p1);


        string Encode(string p0, byte[] p1);


        IRowKeyed Fetch(string p0, byte[] p1);


        void Update(
   string p0,
   string p1,
   string p2,
   int p3);


        void Store(
   byte[] p0,
   string p1,
   string p2,
   int p3);


        void Insert(
   string p0,
   int p1,
   long p2,
   int p3,
   IDataSourceRef p4,
   IValueReference p5,
   ListFieldCollection p6,
   string p7,
   int p8,
   string p9);


        void Patch(int p0, byte[] p1, string p2);


        void Shutdown();


        void Release(nint p0);


        string Digest(
   byte[] p0,
   long p1,
   long p2,
   int p3,
   string p4);


    }


    internal interface IStatementBuilder

    {

        bool IsReady();


        int ReadChunk(byte[] p0, int p1, int p2);


        void WriteChunk(byte[] p0, int p1, int p2);


        void WritePacket(
   byte[] p0,
   int p1,
   int p2,
   int p3);


        object GetCurrent();


        object GetFallback();


        /// <summary>
        /// Wire takes the IByteStream this builder works with. Both sides use byte-array-plus-int
        /// signatures for their chunk and frame methods.
        /// </summary>
        void Wire(IByteStream p0);


        void SetName(string p0);


        void SetTitle(string p0);


        void SetEnabled(bool p0);


        void SetSource(IDataSourceRef p0);


        void SetValue(object p0);


        void SetIndex(int p0);


        void SetTarget(IBinding p0);


        void SetVisible(bool p0);


        void SetStrict(bool p0);


        /// <summary>
        /// SetListener takes an IDownloadEvents, so any IStreamWriter, which extends that
        /// interface, can be passed here.
        /// </summary>
        void SetListener(IDownloadEvents p0);


        void Restart();


        void SetCached(bool p0);


    }


    internal interface IBlockReader

    {

        void ReadInto(byte[] p0, int p1, int p2);


        byte[] ReadAll();


        /// <summary>
        /// GetPosition returns a long although ReadInto takes int arguments, so a position can
        /// exceed what a single call's ints can express.
        /// </summary>
        long GetPosition();


    }
}

// The archive writer TrackingWriter is built on (ArchiveWriterBase, IArchiveWriter, ArchiveEntry and the writer Output it hands each
// call to), which isn't in the first commit: a ZIP archive written over System.IO.Compression,
// as 004's zip writers are. The archive may start at an offset in its file (an archive behind a
// prefix written elsewhere): its header offsets then count from the file's start.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace Twitter.Connector
{
    /// <summary>An entry of the archive: its name and time.</summary>
    internal class ArchiveEntry
    {
        internal string Name;
        internal DateTime Time = DateTime.Now;

        public ArchiveEntry(string name)
        {
            Name = name;
        }
    }

    /// <summary>What an archive writer offers its callers.</summary>
    internal interface IArchiveWriter
    {
        void SetBufferingEnabled(bool c);
        void SetStreamingEnabled(bool c);
        void CompleteWriting();
        void AddEntry(ArchiveEntry c);
        void WriteBytes(byte[] bytes, int offset, int length);
        void WriteLength(int x);
        void SetLevel(int i);
        void Reset();
        void Close();
        void SetName(string s);
        void WriteOffset(long l);
    }

    /// <summary>Checks an archive offset.</summary>
    internal static class ArchiveOffsetCheck
    {
        public static void Check(long offset)
        {
            if (offset < 0)
                throw new ArgumentOutOfRangeException("offset", "An archive offset can not be negative.");
        }
    }

    /// <summary>The offsets an archive was started at (Add adds one).</summary>
    internal sealed class ArchiveOffsets
    {
        internal readonly List<long> Offsets = new List<long>();

        public void Add(long offset)
        {
            Offsets.Add(offset);
        }
    }

    /// <summary>
    /// The base of an archive writer: its inner writer (Output) over the target stream, the offset to
    /// start the archive at before the next entry (PendingOffset, 0 for none) and the offsets taken (Offsets).
    /// </summary>
    internal class ArchiveWriterBase
    {
        internal ArchiveOutput Output = new ArchiveOutput();
        internal long PendingOffset;
        internal ArchiveOffsets Offsets = new ArchiveOffsets();

        /// <summary>Ends the entry being written.</summary>
        public virtual void CompleteWriting()
        {
            Output.EndEntry();
        }
    }

    /// <summary>
    /// The ZIP writer: StartEntry starts an entry, Write and WriteLength write into it, EndEntry ends it,
    /// Finish writes the central directory, Close also closes the target; SetLevel sets the compression
    /// level (0 stores), SetComment the archive's comment, SetOffset the offset the archive starts at in
    /// its file and Start starts it there; SetBuffered buffers the archive in memory until Finish,
    /// SetForwardOnly writes it forward only (entries with data descriptors, for a target that can't seek).
    /// </summary>
    internal sealed class ArchiveOutput
    {
        internal Stream Target;
        private ZipArchive archive;
        private Stream output;
        private Stream entry;
        private CompressionLevel level = CompressionLevel.Optimal;
        private string comment;
        private long offset;
        private bool buffered;
        private bool streaming;

        public void SetBuffered(bool enabled)
        {
            buffered = enabled;
        }

        public void SetForwardOnly(bool enabled)
        {
            streaming = enabled;
        }

        public void SetLevel(int compression)
        {
            level = compression <= 0 ? CompressionLevel.NoCompression : compression < 6 ? CompressionLevel.Fastest : CompressionLevel.Optimal;
        }

        public void SetComment(string text)
        {
            comment = text;
        }

        public void SetOffset(long archiveOffset)
        {
            if (archive != null)
                throw new InvalidOperationException("The archive is already started.");
            offset = archiveOffset;
        }

        /// <summary>Starts the archive (at the offset set).</summary>
        public void Start()
        {
            if (archive != null)
                return;
            if (Target == null)
                throw new InvalidOperationException("The archive has no target stream.");
            if (offset != 0 && (streaming || !Target.CanSeek))
                throw new NotSupportedException("An archive written forward only counts its offsets from its own start; it can not start at an offset.");
            output = buffered ? new MemoryStream() : Target;
            archive = new ZipArchive(new OffsetStream(output, offset, streaming), ZipArchiveMode.Create, true, Encoding.UTF8);
        }

        public void StartEntry(ArchiveEntry next)
        {
            EndEntry();
            Start();
            ZipArchiveEntry created = archive.CreateEntry(next.Name, level);
            created.LastWriteTime = next.Time;
            entry = created.Open();
        }

        public void Write(byte[] bytes, int offset, int length)
        {
            if (entry == null)
                throw new InvalidOperationException("No archive entry is open.");
            entry.Write(bytes, offset, length);
        }

        /// <summary>Writes a length as four bytes, little-endian.</summary>
        public void WriteLength(int length)
        {
            Write(new byte[] { (byte)length, (byte)(length >> 8), (byte)(length >> 16), (byte)(length >> 24) }, 0, 4);
        }

        public void EndEntry()
        {
            if (entry != null)
            {
                entry.Dispose();
                entry = null;
            }
        }

        /// <summary>Writes the central directory (and the comment), and hands a buffered archive to the target.</summary>
        public void Finish()
        {
            if (archive == null)
                return;
            EndEntry();
            archive.Dispose();
            archive = null;
            if (!string.IsNullOrEmpty(comment))
            {
                // The end record closes with the comment's length (0 as written); set it and add the comment.
                byte[] text = Encoding.UTF8.GetBytes(comment);
                output.Seek(-2, SeekOrigin.End);
                output.Write(new byte[] { (byte)text.Length, (byte)(text.Length >> 8) }, 0, 2);
                output.Write(text, 0, text.Length);
            }
            if (buffered)
            {
                ((MemoryStream)output).WriteTo(Target);
                Target.Flush();
            }
        }

        public void Close()
        {
            Finish();
            if (Target != null)
                Target.Close();
        }
    }

    /// <summary>
    /// The stream the archive writes through: positions count from the file's start (the
    /// archive's offset added to what is written from here on; what the target held before is
    /// that offset); forward only when asked, so entries get data descriptors.
    /// </summary>
    internal sealed class OffsetStream : Stream
    {
        private readonly Stream inner;
        private readonly long offset;
        private readonly bool forwardOnly;
        private readonly long start;
        private long written;

        public OffsetStream(Stream inner, long offset, bool forwardOnly)
        {
            this.inner = inner;
            this.offset = offset;
            this.forwardOnly = forwardOnly || !inner.CanSeek;
            start = inner.CanSeek ? inner.Position : 0;
        }

        public override bool CanRead { get { return false; } }
        public override bool CanSeek { get { return !forwardOnly; } }
        public override bool CanWrite { get { return true; } }
        public override long Length { get { return forwardOnly ? offset + written : offset + inner.Length - start; } }

        public override long Position
        {
            get { return forwardOnly ? offset + written : offset + inner.Position - start; }
            set { Seek(value, SeekOrigin.Begin); }
        }

        public override long Seek(long position, SeekOrigin origin)
        {
            if (forwardOnly)
                throw new NotSupportedException("The archive is written forward only.");
            return offset + inner.Seek(origin == SeekOrigin.Begin ? position - offset + start : position, origin) - start;
        }

        public override void Write(byte[] buffer, int index, int count)
        {
            inner.Write(buffer, index, count);
            written += count;
        }

        public override void SetLength(long length)
        {
            inner.SetLength(length - offset + start);
        }

        public override int Read(byte[] buffer, int index, int count)
        {
            throw new NotSupportedException();
        }

        public override void Flush()
        {
            inner.Flush();
        }
    }
}

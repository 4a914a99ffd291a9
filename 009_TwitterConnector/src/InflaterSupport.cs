using System;
using System.IO;
using System.IO.Compression;

namespace Twitter.Connector
{
    /// <summary>
    /// Base of the inflating streams that check a checksum (Crc32Verifier): the compressed bytes are
    /// written in; Close inflates (raw Deflate) what came before the trailer of TrailerLength bytes
    /// into the Output, keeping the CRC-32 of the inflated bytes in Crc, then calls VerifyChecksum
    /// (which reads the trailer with ReadTrailer and ReadLittleEndian) and VerifyAndFinish.
    /// ExpectedChecksum is a checksum known before the data (0: none), Finished is set once
    /// finished, FinishOutput makes finishing also finish the output.
    /// </summary>
    internal abstract class ChecksumInflaterStream : Stream
    {
        protected static int TrailerLength;
        protected internal System.IO.Hashing.Crc32 Crc = new System.IO.Hashing.Crc32();
        protected internal int ExpectedChecksum;
        protected internal bool Finished;
        protected internal bool FinishOutput;
        protected internal InflateOutput Output;
        private readonly MemoryStream input = new MemoryStream();

        protected internal abstract void VerifyChecksum();

        public abstract void VerifyAndFinish();

        /// <summary>The last count bytes written: the trailer.</summary>
        protected internal byte[] ReadTrailer(int count)
        {
            byte[] data = input.ToArray();
            byte[] trailer = new byte[count];
            Array.Copy(data, Math.Max(0, data.Length - count), trailer, 0, Math.Min(count, data.Length));
            return trailer;
        }

        /// <summary>A little-endian number of length bytes at offset.</summary>
        protected internal long ReadLittleEndian(byte[] b, int offset, int length)
        {
            long value = 0;
            for (int i = length - 1; i >= 0; i--)
                value = (value << 8) | b[offset + i];
            return value;
        }

        public override void Write(byte[] buffer, int offset, int count) { input.Write(buffer, offset, count); }

        public override void Close()
        {
            if (!Finished)
            {
                byte[] data = input.ToArray();
                using (DeflateStream inflater = new DeflateStream(new MemoryStream(data, 0, Math.Max(0, data.Length - TrailerLength)), CompressionMode.Decompress))
                {
                    byte[] buffer = new byte[8192];
                    int n;
                    while ((n = inflater.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        Crc.Append(new ReadOnlySpan<byte>(buffer, 0, n));
                        if (Output != null)
                            Output.Write(buffer, 0, n);
                    }
                }
                VerifyChecksum();
                VerifyAndFinish();
            }
            base.Close();
        }

        public override bool CanRead { get { return false; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return !Finished; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }

    /// <summary>Where an inflating stream writes the inflated bytes; Finish finishes it (flushes the stream).</summary>
    internal sealed class InflateOutput
    {
        private readonly Stream target;

        public InflateOutput(Stream target) { this.target = target; }

        public void Write(byte[] buffer, int offset, int count) { target.Write(buffer, offset, count); }

        public void Finish() { target.Flush(); }
    }

    internal static class ChecksumExtensions
    {
        /// <summary>The CRC-32 so far.</summary>
        public static long CurrentValue(this System.IO.Hashing.Crc32 crc) { return crc.GetCurrentHashAsUInt32(); }
    }
}

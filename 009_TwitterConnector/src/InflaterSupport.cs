using System;
using System.IO;
using System.IO.Compression;

namespace Twitter.Connector
{
    /// <summary>
    /// Base of the inflating streams that check a checksum (Crc32Verifier): the compressed bytes are
    /// written in; Close inflates (raw Deflate) what came before the trailer of j bytes into the
    /// output c, keeping the CRC-32 of the inflated bytes in e, then calls VerifyChecksum (which
    /// reads the trailer with Y and r) and VerifyAndFinish. G is a checksum known before the data
    /// (0: none), B is set once finished, ctu makes finishing also finish the output.
    /// </summary>
    internal abstract class ChecksumInflaterStream : Stream
    {
        protected static int j;
        protected internal System.IO.Hashing.Crc32 e = new System.IO.Hashing.Crc32();
        protected internal int G;
        protected internal bool B;
        protected internal bool ctu;
        protected internal InflateOutput c;
        private readonly MemoryStream input = new MemoryStream();

        protected internal abstract void VerifyChecksum();

        public abstract void VerifyAndFinish();

        /// <summary>The last count bytes written: the trailer.</summary>
        protected internal byte[] Y(int count)
        {
            byte[] data = input.ToArray();
            byte[] trailer = new byte[count];
            Array.Copy(data, Math.Max(0, data.Length - count), trailer, 0, Math.Min(count, data.Length));
            return trailer;
        }

        /// <summary>A little-endian number of length bytes at offset.</summary>
        protected internal long r(byte[] b, int offset, int length)
        {
            long value = 0;
            for (int i = length - 1; i >= 0; i--)
                value = (value << 8) | b[offset + i];
            return value;
        }

        public override void Write(byte[] buffer, int offset, int count) { input.Write(buffer, offset, count); }

        public override void Close()
        {
            if (!B)
            {
                byte[] data = input.ToArray();
                using (DeflateStream inflater = new DeflateStream(new MemoryStream(data, 0, Math.Max(0, data.Length - j)), CompressionMode.Decompress))
                {
                    byte[] buffer = new byte[8192];
                    int n;
                    while ((n = inflater.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        e.Append(new ReadOnlySpan<byte>(buffer, 0, n));
                        if (c != null)
                            c.Write(buffer, 0, n);
                    }
                }
                VerifyChecksum();
                VerifyAndFinish();
            }
            base.Close();
        }

        public override bool CanRead { get { return false; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return !B; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }

    /// <summary>Where an inflating stream writes the inflated bytes; WH finishes it (flushes the stream).</summary>
    internal sealed class InflateOutput
    {
        private readonly Stream target;

        public InflateOutput(Stream target) { this.target = target; }

        public void Write(byte[] buffer, int offset, int count) { target.Write(buffer, offset, count); }

        public void WH() { target.Flush(); }
    }

    internal static class ChecksumExtensions
    {
        /// <summary>The CRC-32 so far.</summary>
        public static long Fe(this System.IO.Hashing.Crc32 crc) { return crc.GetCurrentHashAsUInt32(); }
    }
}

/*
 * Holds the shared state of a compressor and the byte buffer it writes into. CompressionStream
 * keeps the caller's input range and a State value and leaves Process to subclasses. Output is
 * packed into its CompressionBuffer as bit fields and drained through ReadOutput or
 * WriteSyncFlush. Finish sets State to 3, which keeps IsFinished false until State is back at 0.
 */
using System;

namespace SshTransport
{
    internal abstract class CompressionStream
    {

        internal static System.Int16 DefaultLevel = -1;
        internal byte[] Window;
        internal System.Int32 ReadCount;
        internal System.Int32 WriteCount;
        internal byte[] InputBuffer;
        internal System.Int32 InputOffset;
        internal System.Int32 InputEnd;
        internal System.Int64 TotalBytes;
        internal CompressionBuffer Bits;
        internal System.Int32 State;

        public abstract System.Int32 Process(byte[] buffer, System.Int32 offset, System.Int32 count);

        public virtual void Reset()
        {
            State = 0;
            TotalBytes = 0L;
            Bits.ResetPositions();
            ReadCount = 1;
            WriteCount = 1;
        }

        public System.Boolean IsFinished()
        {
            // Bits still waiting in the accumulator are not counted, because IsEmpty looks only at
            // WritePosition.
            System.Boolean finished = State == 0 && Bits.IsEmpty();
            return finished;
        }

        public System.Int32 ReadOutput(byte[] buffer, System.Int32 offset, System.Int32 count)
        {
            System.Int32 read = Bits.ReadBytes(buffer, offset, count);
            TotalBytes += read;
            System.Int32 result = read;
            return result;
        }

        /// <summary>
        /// When bits are pending, this appends three zero bits and pads to a byte boundary. It then
        /// writes a 16-bit 0 and its complement 65535, low byte first, so the drained output ends
        /// on a byte-aligned marker. With nothing pending, it only drains.
        /// </summary>
        public System.Int32 WriteSyncFlush(byte[] buffer, System.Int32 offset, System.Int32 count)
        {
            bool empty = Bits.BitCount <= 0;
            if (!empty)
            {
                Bits.WriteBits(0, 3);
                Bits.FlushBits();
                Bits.WriteBits(0, 16);
                Bits.WriteBits(65535, 16);
            }
            System.Int32 read = Bits.ReadBytes(buffer, offset, count);
            return read;
        }

        public void SetInput(byte[] buffer, System.Int32 offset, System.Int32 count)
        {
            // Keeps a reference to the caller's array rather than a copy, so the array must stay
            // unchanged until it is consumed. InputEnd is one past the last byte.
            InputBuffer = buffer;
            InputOffset = offset;
            InputEnd = offset + count;
        }

        public void Finish()
        {
            State = 3;
        }
    }
    internal sealed class CompressionBuffer
    {

        protected internal byte[] Data;
        internal System.Int32 ReadPosition;
        internal System.Int32 WritePosition;
        internal System.Int32 BitAccumulator;
        internal System.Int32 BitCount;
        internal System.Int32 FlushThreshold;

        public CompressionBuffer()
        {
            // The threshold sits 20 bytes below the length, the same gap GrowBuffer keeps. After
            // one growth, the length is 66136 and the threshold 66116.
            Data = new byte[33068];
            FlushThreshold = 33048;
        }

        public void ResetPositions()
        {
            ReadPosition = 0;
            WritePosition = 0;
            BitCount = 0;
        }

        public void GrowBuffer()
        {
            byte[] larger = new byte[Data.Length * 2];
            BufferCopy.Copy(Data, 0, larger, 0, Data.Length);
            Data = larger;
            FlushThreshold = Data.Length - 20;
        }

        public void FlushBits()
        {
            bool skip = !(WritePosition == Data.Length);
            if (!skip)
            {
                GrowBuffer();
            }
            skip = BitCount <= 0;
            if (!skip)
            {
                Data[WritePosition++] = (System.Byte)BitAccumulator;
            }
            skip = BitCount <= 8;
            if (!skip)
            {
                Data[WritePosition++] = (System.Byte)(BitAccumulator >> 8);
            }
            BitAccumulator = 0;
            BitCount = 0;
        }

        public void WriteBits(System.Int32 value, System.Int32 count)
        {
            // value must have no set bits at or above count, or they would mix into later fields.
            // For example, BitCount 14 plus a 3-bit write gives 17 bits: two bytes go out low byte
            // first and 1 bit stays.
            BitAccumulator |= (value << BitCount);
            BitCount += count;
            bool skip = BitCount < 16;
            if (!skip)
            {
                skip = WritePosition <= FlushThreshold;
                if (!skip)
                {
                    GrowBuffer();
                }
                Data[WritePosition++] = (System.Byte)BitAccumulator;
                Data[WritePosition++] = (byte)(BitAccumulator >> 8);
                BitAccumulator >>= 16;
                BitCount -= 16;
            }
        }

        public System.Boolean IsEmpty()
        {
            System.Boolean empty = WritePosition == 0;
            return empty;
        }

        public System.Int32 ReadBytes(byte[] buffer, System.Int32 offset, System.Int32 count)
        {
            // Moves one whole byte out of the accumulator first, so output up to the last full
            // byte is readable; fewer than 8 bits stay behind.
            bool skip = BitCount < 8;
            if (!skip)
            {
                Data[WritePosition++] = (byte)BitAccumulator;
                BitAccumulator >>= 8;
                BitCount -= 8;
            }
            // Once everything has been read, both positions drop to 0 so the space is reused from
            // the start.
            count = System.Math.Min(count, WritePosition - ReadPosition);
            BufferCopy.Copy(Data, ReadPosition, buffer, offset, count);
            ReadPosition += count;
            skip = !(ReadPosition == WritePosition);
            if (!skip)
            {
                ReadPosition = WritePosition = 0;
            }
            System.Int32 result = count;
            return result;
        }
    }
}

/*
 * Implements the writer abstraction over a ByteBuffer2: the four overrides forward to buffer. Any
 * exception from writing is rethrown by ThrowWriteError as an IOException with the same message.
 */
using System;

namespace SshTransport
{
	internal class MemoryBinaryWriter : BinaryWriterBase
	{
		private ByteBuffer2 buffer;

		public MemoryBinaryWriter()
		{
			buffer = new ByteBuffer2();
		}

		public override void WriteRaw(byte[] source, int offset, int count)
		{
			try
			{
				buffer.Qx(source, offset, count);
			}
			catch (Exception ex)
			{
				ThrowWriteError(ex);
			}
		}

		public override int GetLength()
		{
			return (int)buffer.D();
		}

		public override byte[] ToArray()
		{
			return buffer.i();
		}

		public override void Clear()
		{
			buffer.V();
		}
	}
}

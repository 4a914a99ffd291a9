/*
 * Restricts a ByteStream to a window: the constructor seeks to the start offset, and reads then
 * pass through at most count bytes, or all remaining bytes when count is -1. Seek failures are
 * held and thrown on the first read.
 */
namespace ODataProvider
{
	/// <summary> A stream that skips to a start offset of an underlying
	/// stream and then returns at most a given number of bytes.
	/// </summary>
	
	internal  sealed class LimitedStream:ByteStream
	{
		private  ByteStream source;
		private  long remaining;
		private  System.IO.IOException pendingError = null;
		private  bool closeSource = true;
		
		
		internal LimitedStream(ByteStream source, long start, long count, bool closeSource)
		{
			this.source = source;
			try
			{
				long skipped = source.Seek(start);
				if (skipped != start)
				{
					// A short seek means the start of the window was not reached, and this error
					// is thrown on the first read.
					pendingError = new System.IO.IOException();
				}
			}
			catch (System.IO.IOException ex)
			{
				pendingError = ex;
			}
			remaining = count;
			this.closeSource = closeSource;
		}
		
		public override int ReadBuffer(byte[] buffer, int offset, int count)
		{
			int index, value, result;

			if (offset + count > buffer.Length)
			{
				count = buffer.Length - offset;
			}

			// Copies byte by byte so the limit is checked on each byte; at the end it returns 0,
			// not -1.
			for (index = 0; index < count; index++)
			{
				value = ReadByte();
				if (value == - 1)
				{
					break;
				}
			  
				buffer[offset++] = (byte) value;
			}

			result = index;
			return result;
		}
		
		public override int ReadByte()
		{
			int result;
			if (pendingError != null)
			{
				throw (pendingError);
			}

			if (remaining == - 1)
			{
				result = source.ReadByte();
			}
			else if (remaining > 0)
			{
				remaining -= 1;
				result = source.ReadByte();
			}
			else
			{
				result = - 1;
			}

			return result;
		}
		
		public override void  Close()
		{
			if (closeSource)
			{
				source.Close();
			}
			return ;
		}
	}
}

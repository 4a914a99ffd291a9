/*
 * Wraps a ByteStream in a sliding buffer and ends each read at the next occurrence of a byte
 * pattern, returning -2 there instead of data, so a caller can read a MIME message section by
 * section. Reads refill or enlarge the buffer, and FindBoundary recomputes where the next match
 * lies after every buffer change or pattern swap. SetBoundaryBytes lets the caller switch patterns
 * mid-stream without losing buffered bytes. Errors from reading the source are stored and rethrown
 * on the next read. GetPosition reports the source offset of the next unread byte, which
 * MimeMessage uses to record where each part begins and ends.
 */
using System.IO;

namespace ODataProvider
{
	/// <summary> This stream takes a stream and a boundary string
	/// as a parameter. When the boundary string is encountered the
	/// stream returns EOF but no more data is taken from the underlying
	/// stream.
	/// </summary>
	
	internal  sealed class BoundaryStream:ByteStream
	{
		private  ByteStream source;
		private  byte[] boundary;
		
		private  bool sourceOpen = true;
		private  int bufferSize = 20000;
		private  int totalRead = 0;
		private  int position = 0;
		/// <summary>
		/// Index in buffer of the next match, or a value past length when there is none; the
		/// starting value lies beyond any position, so the first read does not report a boundary.
		/// </summary>
		private  int boundaryIndex = 20001;
		/// <summary>
		/// Bytes at or past this index could start a match cut off by the buffer end, so reads
		/// refill before serving them; starting at 0 forces a refill on the first read.
		/// </summary>
		private  int refillMark = 0;
		private  int length = 0;
		private  byte[] buffer = new byte[20000];
		
		internal System.IO.IOException pendingException = null;
		private  bool boundaryHit = false;
		
		private  bool requireDelimiter = false;
		
		internal BoundaryStream(ByteStream source, byte[] boundary)
		{
			this.source = source;
			this.boundary = boundary;
		}
		
		private  void  FindBoundary()
		{
			// For example, a length of 20000 and a 4-byte pattern give 19997, because from there
			// fewer than 4 bytes remain and a match there cannot be confirmed.
			refillMark = length - boundary.Length + 1;

			int posx = position;
			while (true)
			{
				posx = ByteBuffer2.IndexOf(buffer, boundary, posx, length);
				// With delimiter checking on, a match only counts when the next byte is '-', CR,
				// LF, space or tab; a match that ends the buffer is accepted because its next byte
				// is not yet known.
				if (requireDelimiter && posx != - 1 && length > posx + boundary.Length)
				{
					byte b = buffer[posx + boundary.Length];
					if (b != '-' && b != '\r' && b != '\n' && b != ' ' && b != '\t')
					{
						posx += boundary.Length;
						continue;
					}
				}
				break;
			}

			boundaryIndex = (posx != - 1)?posx:length + 1;
			return ;
		}
		
		public  void  SetRequireDelimiter(bool value)
		{
			requireDelimiter = value;
			return ;
		}
		
		internal  void  SetBoundaryBytes(byte[] value)
		{
			boundaryHit = false;
			boundary = value;
			// Refills first if fewer bytes than the new pattern remain buffered, so the search can
			// see a full match.
			if (position + value.Length > length)
			{
				Refill();
			}
			FindBoundary();
			return ;
		}
		
		private  void  Refill()
		{
			int remaining = length - position;
			// Moves the unread bytes to the front so the free space at the end can be filled from
			// the source.
			ArrayCopy.e(buffer, position, buffer, 0, remaining);
			refillMark -= position;
			position = 0;
			try
			{
				int read = source.ReadBuffer(buffer, remaining, bufferSize - remaining);
				sourceOpen = read != - 1;
				if (read == - 1)
				{
					read = 0;
				}
				length = remaining + read;
				totalRead += read;
			}
			catch (System.IO.IOException ex)
			{
				// The exception is stored rather than thrown, and the next ReadByte or ReadBuffer
				// call rethrows it.
				pendingException = ex;
			}
			return ;
		}
		private  void  Grow(int size)
		{
			int remaining = length - position;
			
			byte[] previous = buffer;
			// Replaces the buffer with one of exactly the requested size, and bufferSize keeps
			// that size for later refills.
			buffer = new byte[bufferSize = size];
			ArrayCopy.e(previous, position, buffer, 0, remaining);
			position = 0;

			try
			{
				int read = source.ReadBuffer(buffer, remaining, size - remaining);
				sourceOpen = read != - 1;
				if (read == - 1)
				{
					read = 0;
				}
				length = remaining + read;
				totalRead += read;
			}
			catch (System.IO.IOException ex)
			{
				pendingException = ex;
			}
			return ;
		}
		
		public override int ReadByte()
		{
			int result;
			if (pendingException != null)
			{
				throw (pendingException);
			}

			if (!sourceOpen)
			{
				result = position >= length ? - 1 : buffer[position++];
			}
			else if (position == boundaryIndex)
			{
				// Skips the pattern bytes and returns -2 once; the next call continues with the
				// bytes after the pattern.
				position += boundary.Length;
				FindBoundary();
				boundaryHit = true;
				result = - 2;
			}
			else if (position >= refillMark)
			{
				Refill();
				FindBoundary();
				result = ReadByte();
			}
			else
			{
				result = buffer[position++];
			}

			return result;
		}
		
		public override int ReadBuffer(byte[] target, int offset, int count)
		{
			int available, copied, result;
			if (pendingException != null)
			{
				throw (pendingException);
			}

			if (!sourceOpen)
			{
				available = count < length - position ? count : length - position;
				if (available == 0)
				{
					result = - 1;
				}
				else
				{
					ArrayCopy.e(buffer, position, target, offset, available);
					position += available;
					result = available;
				}
			}
			else if (position == boundaryIndex)
			{
				position += boundary.Length;
				FindBoundary();
				boundaryHit = true;
				result = - 2;
			}
			else if (position + count >= boundaryIndex && boundaryIndex < length)
			{
				copied = boundaryIndex - position;
				ArrayCopy.e(buffer, position, target, offset, copied);
				position = boundaryIndex;
				result = copied;
			}
			else if (position + count + boundary.Length > length)
			{
				// Enlarges the buffer so the requested count plus a full pattern fits, then
				// retries; for example, a count of 20000 with a 4-byte pattern gives 20004.
				Grow(count + boundary.Length);
				FindBoundary();
				result = ReadBuffer(target, offset, count);
			}
			else if (position + count > refillMark)
			{
				Refill();
				FindBoundary();
				result = ReadBuffer(target, offset, count);
			}
			else
			{
				ArrayCopy.e(buffer, position, target, offset, count);
				position += count;
				result = count;
			}

			return result;
		}
		
		internal  string  ReadAllText(ITextDecoder decoder)
		{
			byte[] chunk = new byte[20000];
			ByteBuffer2 output = new ByteBuffer2();
			
			int count;
			try
			{
				// The loop stops at the first negative result, which is -1 at the end of the
				// source or -2 at the pattern.
				while ((count = this.Read(chunk)) >= 0)
				{
					output.Append(chunk, 0, count);
				}
			}
			catch (System.IO.IOException ex)
			{
				throw (new DirectoryException(ex));
			}
			return decoder.l(output.ToArray());
		}
		
		internal  byte[] ReadAllBytes()
		{
			byte[] chunk = new byte[20000];
			ByteBuffer2 output = new ByteBuffer2();
			
			int count;
			
			
			try
			{
				while ((count = this.Read(chunk)) >= 0)
				{
					output.Append(chunk, 0, count);
				}
			}
			catch (System.IO.IOException ex)
			{
				throw (new DirectoryException(ex));
			}

			return output.ToArray();
		}
		
		internal  long  GetPosition()
		{
			// Subtracts the bytes still buffered from the source bytes consumed; for example,
			// totalRead 20004, length 20004 and position 100 give 100.
			return totalRead - (length - position);
		}
		
		internal  long  GetTotalRead()
		{
			return totalRead;
		}
		
		internal  bool  DrainStream()
		{
			byte[] chunk = new byte[20000];
			int count;
			
			try
			{
				while ((count = this.Read(chunk)) >= 0)
				{
				}
			}
			catch (System.IO.IOException)
			{
				throw (new DirectoryException(305, "Could not read file."));
			}
			// Returns true when reading stopped at the pattern and false when the source ended
			// first.
			return count == - 2;
		}
		
		public override void  Close()
		{
			source.Close();
			return ;
		}
	}
}

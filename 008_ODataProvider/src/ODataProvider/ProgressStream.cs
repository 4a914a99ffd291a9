/*
 * Passes reads through to a ByteStream and converts the count of bytes read into a percentage
 * between startPercent and endPercent, which it reports to its MimeMessage owner.
 */
namespace ODataProvider
{
	/// <summary> A stream that reports the progress of an underlying read loop.
	/// </summary>
	
	internal  sealed class ProgressStream:ByteStream
	{

		private  ByteStream source;
		private  long totalLength;
		private  int startPercent;
		private  int endPercent;
		private  long step;
		private  object syncRoot;
		private  MimeMessage owner;
		
		private  long bytesRead = 0;
		private  long lastReported = 0;
		
		internal ProgressStream(ByteStream source, long length, int startPercent, int endPercent, MimeMessage owner, object syncRoot)
		{
			this.source = source;
			totalLength = length;
			this.startPercent = startPercent;
			this.endPercent = endPercent;
			this.owner = owner;
			this.syncRoot = syncRoot;
			
			// This is the number of bytes between reports: a length of 5000 over 0 to 100 gives
			// 50, and an empty or reversed range uses 1000000.
			step = (endPercent > startPercent)?totalLength / (endPercent - startPercent):1000000;
		}
		
		private  void  Advance(int count)
		{
			bytesRead += count;
			if (bytesRead - lastReported > step)
			{
				lock (syncRoot)
				{
					if (totalLength != 0)
					{
						// Maps the bytes read into the range, so 2500 of 5000 over 0 to 100
						// reports 50; a zero length skips reporting.
						owner.NotifyProgress(startPercent + (int) ((bytesRead * (endPercent - startPercent)) / totalLength));
					}
					lastReported = bytesRead;
				}
			}
			return ;
		}
		
		public override int ReadByte()
		{
			int value = source.ReadByte();
			Advance(1);
			return value;
		}
		
		public override int Read(byte[] buffer)
		{
			int count = source.Read(buffer);
			Advance(count);
			return count;
		}
		
		public override int ReadBuffer(byte[] buffer, int offset, int count)
		{
			int read = source.ReadBuffer(buffer, offset, count);
			Advance(read);
			return read;
		}
		
		public override long Seek(long count)
		{
			long skipped = source.Seek(count);
			// Seeked bytes count toward progress but do not trigger a report.
			bytesRead += count;
			return skipped;
		}
		
		public override void  Close()
		{
			source.Close();
			return ;
		}
	}
}

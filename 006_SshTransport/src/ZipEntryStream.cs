namespace SshTransport {
	internal sealed class ZipEntryStream : DataStream {
		internal ZipRandomReader Reader;
		internal long Position;
		internal long End;
		public ZipEntryStream(ZipRandomReader reader, long start, long length) {
			Reader    = reader;
			Position  = start;
			End       = start + length;
		}
		public override int Available() {
			return (int) (End - Position);
		}
		public override int ReadByte() {
			if (Position == End)
			{
				return -1;
			}
			Reader.Seek(Position++);
			return Reader.ReadByte() & 255;
		}
		public override int Read(byte[] buffer, int offset, int length) {
			if (length > End - Position)
			{
				length = (int) (End - Position);
				if (length == 0)
				{
					return -1;
				}
			}
			Reader.Seek(Position);
			int count = Reader.Read(buffer, offset, length);
			if (count > 0)
			{
				Position += length;
			}
			return count;
		}
		public override long Seek(long count) {
			if (count < 0L)
			{
				return 0;
			}
			if (count > End - Position)
			{
				count = End - Position;
			}
			Position += count;
			return count;
		}
	}
}

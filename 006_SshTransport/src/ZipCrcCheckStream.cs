/*
 * Passes reads straight through to an inner DataStream; when verify is true, a Crc32 also takes in
 * the bytes that each Read actually returned. Close closes the inner stream first, then throws
 * CryptoWrapException 127 if the expected and accumulated values differ. Available and ReadByte
 * throw, so callers must use Read.
 */
namespace SshTransport {
	internal sealed class ZipCrcCheckStream : DataStream {
		internal DataStream InnerStream;
		internal Crc32 Checksum;
		internal int ExpectedCrc;
		public ZipCrcCheckStream(DataStream innerStream, int expectedCrc, bool verify) {
			InnerStream = innerStream;
			if (verify)
			{
				this.Checksum = new Crc32();
				ExpectedCrc   = expectedCrc;
			}
		}
		public override int Available() {
			throw new System.IO.IOException("Method not supported");
		}
		public override int ReadByte() {
			throw new System.IO.IOException("Method not supported");
		}
		public override long Seek(long count) {
			return InnerStream.Seek(count);
		}
		public override int Read(byte[] buffer, int offset, int length) {
			int count = InnerStream.Read(buffer, offset, length);
			if (this.Checksum != null)
			{
				this.Checksum.Ys(buffer, offset, count);
			}
			return count;
		}
		public override void Close() {
			InnerStream.Close();
			// The uint cast compares the stored bits as unsigned, so an ExpectedCrc of -1 matches
			// a checksum of 4294967295.
			if (this.Checksum != null && (uint) ExpectedCrc != this.Checksum.LJ())
			{
				throw new CryptoWrapException(127, "The CRC checksum is incorrect.");
			}
		}
	}
}

/*
 * Reverses a keyed byte-by-byte transform over a DataStream. Each input byte is XORed with
 * Keys.G() and the output byte is passed to Keys.b, so Keys advances once per byte and reads must
 * happen strictly in order. The constructor uses up the 12-byte header before any caller reads,
 * and rejects the password when the header's last byte matches neither check value.
 */
namespace SshTransport {
	internal sealed class ZipCryptoDecryptStream : DataStream {
		internal DataStream BaseStream;
		internal ZipCipherKeys Keys;
		internal long DosTime;
		internal long Crc;
		public ZipCryptoDecryptStream(DataStream baseStream, byte[] password, long dosTime, long crc) {
			BaseStream = baseStream;
			Keys       = new ZipCipherKeys(password);
			DosTime    = dosTime;
			Crc        = crc;
			ReadEncryptionHeader();
		}
		private void ReadEncryptionHeader() {
			for (int index = 0; index < 12; index++)
			{
				int value = BaseStream.ReadByte();
				if (index == 11)
				{
					byte check = (byte) (value ^ Keys.G());
					// Either value is accepted: bits 24 to 31 of DosTime, or bits 8 to 15 of Crc.
					if (check != (byte) (DosTime >> 24) && check != (byte) (Crc >> 8))
					{
						throw new CryptoWrapException(105, "The password supplied is incorrect.");
					}
				}
				Keys.b((byte) (value ^ Keys.G()));
			}
		}
		public override int ReadByte() {
			int value = BaseStream.ReadByte();
			if (value == -1)
			{
				return -1;
			}
			// In C#, & binds tighter than ^, so the byte is masked to 0..255 before the XOR; the
			// -1 end marker above returns without touching Keys.
			int plain = value & 255 ^ Keys.G();
			Keys.b((byte) plain);
			return plain & 255;
		}
		public override int Read(byte[] buffer, int offset, int length) {
			int count = BaseStream.Read(buffer, offset, length);
			for (int index = 0; index < count; index++)
			{
				buffer[offset + index] = (byte) (buffer[offset + index] & 255 ^ Keys.G());
				Keys.b(buffer[offset + index]);
			}
			return count;
		}
	}
}

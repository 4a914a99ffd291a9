using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;

namespace GoogleCalendarProvider {
	/// <summary>What the zip writers of ZipWriter.cs (ZipWriter, ZipStreamWriter) offer their callers.</summary>
	internal interface IZipArchiveWriter {
		void PutNextEntry(ZipEntry entry);
		void CloseEntry();
		void Write(byte[] buffer, int offset, int count);
		void WriteByte(int value);
		void WriteCentralDirectory();
		void Finish();
		void SetComment(string text);
		void SetArchiveOffset(long offset);
		void SetCompressionLevel(int level);
		void SetZip64Enabled(bool enabled);
		void SetOutputLeaveOpen(bool leaveOpen);
	}

	/// <summary>
	/// Where a zip writer puts its bytes: written, flushed, closed; marks remember a place by name
	/// (SeekToMark goes back to the newest of that name, RewindToMark returns to where it was), so
	/// a header can be patched once its entry is written. CanSeek() true asks for a data
	/// descriptor after each entry (the place can't be patched).
	/// </summary>
	internal interface ZipDataSink {
		void Write(byte[] buffer, int offset, int count);
		void WriteByte(int value);
		void Flush();
		void Close();
		void AddMark(string name);
		bool SeekToMark(string name);
		void RewindToMark();
		bool CanSeek();
		void SetLeaveOpen(bool value);
	}

	/// <summary>Takes the bytes a zip writer puts out (ZipBufferedStream hands them on).</summary>
	internal interface IEntryDataSink {
		void ProcessData(byte[] buffer, int offset, int count);
	}

	/// <summary>The owner of a zip writer.</summary>
	internal interface IZipHost {
	}

	/// <summary>An owner that wants to know the writer it made (nA).</summary>
	internal interface IZipNotifier : IZipHost {
		void nA(ZipWriterCore writer);
	}

	/// <summary>
	/// An output stream as ZipMarkedStream uses it: D writes, I writes a byte, w is the position,
	/// B seeks to a position, Q cuts the stream at a length, c closes it.
	/// </summary>
	internal class RawOutputStream {
		private readonly Stream stream;
		public RawOutputStream(Stream stream) { this.stream = stream; }
		public void D(byte[] buffer, int offset, int count) { stream.Write(buffer, offset, count); }
		public void I(int value) { stream.WriteByte((byte)value); }
		public long w() { return stream.Position; }
		public void B(long position) { stream.Seek(position, SeekOrigin.Begin); }
		public void Q(long length) { stream.Flush(); if (stream.CanSeek) stream.SetLength(length); }
		public void c() { stream.Close(); }
	}

	/// <summary>Sizes past which a zip record holds all ones and the value goes into a Zip64 field.</summary>
	internal static class ZipConstants {
		/// <summary>The largest size or offset a 32-bit field holds.</summary>
		public static readonly long g = 0xFFFFFFFFL;
		/// <summary>The largest directory offset the end record holds.</summary>
		public static readonly long B = 0xFFFFFFFFL;
	}

	/// <summary>
	/// The bytes of entry names: Tx in the zip default code page (437), ec in a named encoding (an
	/// unknown name throws ExceptionMessages); TK tells an encoding other than UTF-8, whose names
	/// don't set the UTF-8 flag.
	/// </summary>
	internal static class ZipEncoding {
		public static bool TK(string encoding) {
			if (string.IsNullOrEmpty(encoding)) return true;
			try {
				return Encoding.GetEncoding(encoding).CodePage != 65001;
			} catch (ArgumentException) {
				return true;
			}
		}

		public static byte[] Tx(string text) {
			Encoding encoding;
			try {
				encoding = Encoding.GetEncoding(437);
			} catch (Exception) {
				encoding = Encoding.ASCII;
			}
			return encoding.GetBytes(text ?? "");
		}

		public static byte[] ec(string text, string encoding) {
			try {
				return Encoding.GetEncoding(encoding).GetBytes(text ?? "");
			} catch (ArgumentException) {
				throw new ExceptionMessages(199, "Invalid encoding " + encoding + ".");
			}
		}
	}

	/// <summary>The CRC-32 of zip entries: r starts again, lO adds bytes, Es gives the value.</summary>
	internal sealed class Crc32 {
		internal static readonly uint[] Table = MakeTable();
		private uint value = 0xFFFFFFFF;

		private static uint[] MakeTable() {
			uint[] table = new uint[256];
			for (uint n = 0; n < 256; n++) {
				uint c = n;
				for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
				table[n] = c;
			}
			return table;
		}

		public void r() { value = 0xFFFFFFFF; }

		public void lO(byte[] buffer, int offset, int count) {
			for (int i = offset; i < offset + count; i++) value = Table[(value ^ buffer[i]) & 0xFF] ^ (value >> 8);
		}

		public long Es() { return (long)(value ^ 0xFFFFFFFF); }
	}

	/// <summary>
	/// The traditional zip cipher (three keys, set from the password): M gives the next key byte,
	/// p takes the plain byte, so a byte is encrypted as plain ^ M() and then p(plain).
	/// </summary>
	internal sealed class ZipCipher {
		private uint key0 = 0x12345678, key1 = 0x23456789, key2 = 0x34567890;

		public ZipCipher(byte[] password) {
			foreach (byte b in password) p(b);
		}

		public byte M() {
			uint temp = (key2 | 2) & 0xFFFF;
			return (byte)((temp * (temp ^ 1)) >> 8);
		}

		public void p(byte plain) {
			key0 = Crc32.Table[(key0 ^ plain) & 0xFF] ^ (key0 >> 8);
			key1 = (key1 + (key0 & 0xFF)) * 134775813 + 1;
			key2 = Crc32.Table[(key2 ^ (key1 >> 24)) & 0xFF] ^ (key2 >> 8);
		}
	}

	/// <summary>
	/// The salt of AES-encrypted entries: csp, a salt to use; B(true) keeps one salt for every
	/// entry (the given one, or the first one made), B(false) makes a new one per entry.
	/// </summary>
	internal sealed class ZipEncryptionOptions {
		public byte[] csp;
		private bool keepSalt;
		public void B(bool keep) { keepSalt = keep; }
		public bool KeepsSalt() { return keepSalt; }
	}

	/// <summary>
	/// The AES encryption of an entry (WinZip AE-x): the salt and the password check go out first,
	/// every byte then goes out AES-CTR encrypted with a little-endian counter from 1, and o() ends
	/// the entry with the first 10 bytes of its HMAC-SHA1 and gives back the stream under it; a()
	/// is the number of bytes added (salt, check and code). Strength (Ef) 1, 2, 3: 128, 192, 256 bits.
	/// </summary>
	internal sealed class ZipEncryptedStream : ZipDataSink {
		private readonly ZipDataSink inner;
		private readonly ICryptoTransform aes;
		private readonly HMACSHA1 mac;
		private readonly byte[] counter = new byte[16];
		private readonly byte[] keyStream = new byte[16];
		private int used = 16;
		private readonly int saltLength;

		public ZipEncryptedStream(ZipDataSink inner, int strength, byte[] password, ZipEncryptionOptions options) {
			this.inner = inner;
			int keyLength = strength == 1 ? 16 : strength == 2 ? 24 : 32;
			saltLength = keyLength / 2;
			byte[] salt = options.csp;
			if (salt == null || salt.Length != saltLength || !options.KeepsSalt()) {
				salt = new byte[saltLength];
				using (RandomNumberGenerator random = RandomNumberGenerator.Create()) random.GetBytes(salt);
				if (options.KeepsSalt()) options.csp = salt;
			}
			byte[] keys;
			using (Rfc2898DeriveBytes derive = new Rfc2898DeriveBytes(password, salt, 1000)) keys = derive.GetBytes(keyLength * 2 + 2);
			byte[] aesKey = new byte[keyLength], macKey = new byte[keyLength];
			Array.Copy(keys, 0, aesKey, 0, keyLength);
			Array.Copy(keys, keyLength, macKey, 0, keyLength);
			Aes cipher = Aes.Create();
			cipher.Mode = CipherMode.ECB;
			cipher.Padding = PaddingMode.None;
			aes = cipher.CreateEncryptor(aesKey, null);
			mac = new HMACSHA1(macKey);
			inner.Write(salt, 0, salt.Length);
			inner.Write(keys, keyLength * 2, 2);
		}

		public void Write(byte[] buffer, int offset, int count) {
			byte[] output = new byte[count];
			for (int i = 0; i < count; i++) {
				if (used == 16) {
					for (int j = 0; j < 16 && ++counter[j] == 0; j++) { }
					aes.TransformBlock(counter, 0, 16, keyStream, 0);
					used = 0;
				}
				output[i] = (byte)(buffer[offset + i] ^ keyStream[used++]);
			}
			mac.TransformBlock(output, 0, count, null, 0);
			inner.Write(output, 0, count);
		}

		public void WriteByte(int value) { Write(new byte[] { (byte)value }, 0, 1); }

		/// <summary>Writes the authentication code and gives back the stream under this one.</summary>
		public ZipDataSink o() {
			mac.TransformFinalBlock(new byte[0], 0, 0);
			inner.Write(mac.Hash, 0, 10);
			return inner;
		}

		public long a() { return saltLength + 2 + 10; }

		public void Flush() { inner.Flush(); }
		public void Close() { inner.Close(); }
		public void AddMark(string name) { inner.AddMark(name); }
		public bool SeekToMark(string name) { return inner.SeekToMark(name); }
		public void RewindToMark() { inner.RewindToMark(); }
		public bool CanSeek() { return inner.CanSeek(); }
		public void SetLeaveOpen(bool value) { inner.SetLeaveOpen(value); }
	}

	/// <summary>
	/// An entry of a zip archive as the writer reads it. a: name; g: the compression method asked
	/// (0 stored, 8 deflated; BZip2 and PPMd have no compressor here and are refused), U: the level;
	/// v()/Q: the method written (99 for AES); D/v(long): CRC; J/p(long): compressed size;
	/// L/K: uncompressed size; tY/Ea: offset of the local header; tD: DOS date and time; tU:
	/// comment; tg: text; ta: external attributes; EZ: extra data; Y: Zip64; EJ: explicit flags
	/// (-1 none); p(): a data descriptor follows the data; Z: encrypted, EL the password bytes,
	/// Eg: with the traditional cipher, EY: with AES (Ef strength, Ep salt, ED a salt per entry,
	/// tf adds the AES extra field, EY(int) keeps the descriptor length).
	/// </summary>
	internal class ZipEntry {
		private readonly string name;
		private int method = 8;
		private int writtenMethod;
		public int Level = 6;
		public long Crc;
		public long CompressedSize;
		public long Size;
		public long HeaderOffset;
		public DateTime Modified = DateTime.Now;
		public string Comment = "";
		public bool Text;
		public int ExternalAttributes;
		public byte[] Extra = new byte[0];
		public bool Zip64;
		public int Flags = -1;
		public bool Streamed;
		public string Password = "";
		public bool UseAes;
		public int AesStrength = 3;
		public byte[] Salt;
		public bool SaltPerEntry = true;
		public int DescriptorLength;

		public ZipEntry(string name) {
			this.name = name;
			if (name.EndsWith("/")) ExternalAttributes = 0x10;
		}

		public int Method {
			get { return method; }
			set {
				if (value != 0 && value != 8) throw new NotSupportedException("Compression method " + value + " is not supported; use 0 (stored) or 8 (deflated).");
				method = value;
			}
		}

		public string a() { return name; }
		public int g() { return method; }
		public int U() { return Level; }
		public int v() { return writtenMethod; }
		public void Q(int value) { writtenMethod = EY() ? 99 : value; }
		public long D() { return Crc; }
		public void v(long crc) { Crc = crc; }
		public long J() { return CompressedSize; }
		public void p(long size) { CompressedSize = size; }
		public long L() { return Size; }
		public void K(long size) { Size = size; }
		public long tY() { return HeaderOffset; }
		public void Ea(long offset) { HeaderOffset = offset; }
		public int tv() { return UseAes ? 51 : Zip64 ? 45 : 20; }
		public string tU() { return Comment; }
		public bool tg() { return Text; }
		public int ta() { return ExternalAttributes; }
		public byte[] EZ() { return Extra; }
		public bool Y() { return Zip64; }
		public int EJ() { return Flags; }
		public bool p() { return Streamed; }
		public bool Z() { return Password.Length > 0; }
		public byte[] EL() { return Encoding.UTF8.GetBytes(Password); }
		public bool Eg() { return Z() && !UseAes; }
		public bool EY() { return Z() && UseAes; }
		public void EY(int descriptorLength) { DescriptorLength = descriptorLength; }
		public int Ef() { return AesStrength; }
		public byte[] Ep() { return Salt; }
		public bool ED() { return SaltPerEntry; }

		public int tD() {
			DateTime t = Modified.Year < 1980 ? new DateTime(1980, 1, 1) : Modified;
			int date = ((t.Year - 1980) << 9) | (t.Month << 5) | t.Day;
			int time = (t.Hour << 11) | (t.Minute << 5) | (t.Second / 2);
			return (date << 16) | time;
		}

		/// <summary>Adds the AES extra field (0x9901: AE-2, vendor "AE", strength, the real method).</summary>
		public void tf() {
			byte[] field = { 0x01, 0x99, 7, 0, 2, 0, (byte)'A', (byte)'E', (byte)AesStrength, (byte)method, 0 };
			byte[] extra = new byte[Extra.Length + field.Length];
			Array.Copy(Extra, extra, Extra.Length);
			Array.Copy(field, 0, extra, Extra.Length, field.Length);
			Extra = extra;
		}
	}

	/// <summary>
	/// The deflater of a zip writer: ms starts an entry's compressed data, e takes bytes, lj passes
	/// on what is ready, J is the number of compressed bytes; the writer ends the data (End).
	/// The compressed bytes go to the writer's current output, through its cipher when it has one.
	/// </summary>
	internal sealed class ZipDeflater {
		private readonly ZipWriterBase owner;
		private DeflateStream deflate;
		private long written;
		internal CompressionLevel Level = CompressionLevel.Optimal;

		public ZipDeflater(ZipWriterBase owner) { this.owner = owner; }

		public void ms() {
			written = 0;
			deflate = new DeflateStream(new Output(this), Level, true);
		}

		public void e(byte[] buffer, int offset, int count) { deflate.Write(buffer, offset, count); }

		public void lj(byte[] buffer, int offset, int count) { }

		public long J() { return written; }

		internal void End() {
			if (deflate == null) return;
			deflate.Close();
			deflate = null;
		}

		private sealed class Output : Stream {
			private readonly ZipDeflater deflater;
			public Output(ZipDeflater deflater) { this.deflater = deflater; }
			public override bool CanRead { get { return false; } }
			public override bool CanSeek { get { return false; } }
			public override bool CanWrite { get { return true; } }
			public override long Length { get { throw new NotSupportedException(); } }
			public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
			public override void Flush() { }
			public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
			public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
			public override void SetLength(long value) { throw new NotSupportedException(); }
			public override void Write(byte[] buffer, int offset, int count) {
				deflater.written += count;
				deflater.owner.Out(buffer, offset, count);
			}
		}
	}

	/// <summary>
	/// The base of the zip writer core: the output (w), the deflater (t), the cipher of the entry
	/// (djv), little-endian numbers (x two bytes, S four, H eight), Write to compress, and
	/// WriteCentralDirectory, which here ends the entry's compressed data (the core writes the
	/// directory itself); J counts the bytes the output hands on.
	/// </summary>
	internal class ZipWriterBase {
		protected internal ZipDataSink w;
		protected internal ZipDeflater t;
		protected internal ZipCipher djv;
		protected internal IZipHost Host;
		protected internal long BytesOut;

		public ZipWriterBase(ZipDataSink sink, IZipHost host) {
			w = sink;
			Host = host;
			t = new ZipDeflater(this);
		}

		/// <summary>Compression level 0 stores fast, 1 to 5 compress fast, above that as well as possible.</summary>
		public void T(int level) {
			t.Level = level <= 0 ? CompressionLevel.NoCompression : level < 6 ? CompressionLevel.Fastest : CompressionLevel.Optimal;
		}

		public void x(int value) { w.Write(new byte[] { (byte)value, (byte)(value >> 8) }, 0, 2); }

		public void S(int value) { w.Write(BitConverter.IsLittleEndian ? BitConverter.GetBytes(value) : Reverse(BitConverter.GetBytes(value)), 0, 4); }

		public void H(long value) { w.Write(BitConverter.IsLittleEndian ? BitConverter.GetBytes(value) : Reverse(BitConverter.GetBytes(value)), 0, 8); }

		private static byte[] Reverse(byte[] bytes) { Array.Reverse(bytes); return bytes; }

		public void J(byte[] buffer, int count) { BytesOut += count; }

		public virtual void Write(byte[] buffer, int offset, int count) { t.e(buffer, offset, count); }

		public virtual void WriteCentralDirectory() { t.End(); }

		public virtual void Finish() { w.Close(); }

		/// <summary>Compressed bytes to the output, encrypted first when the entry has a cipher.</summary>
		internal void Out(byte[] buffer, int offset, int count) {
			if (djv != null) {
				byte[] copy = new byte[count];
				for (int i = 0; i < count; i++) {
					byte plain = buffer[offset + i];
					copy[i] = (byte)(plain ^ djv.M());
					djv.p(plain);
				}
				w.Write(copy, 0, count);
			} else {
				w.Write(buffer, offset, count);
			}
		}
	}
}

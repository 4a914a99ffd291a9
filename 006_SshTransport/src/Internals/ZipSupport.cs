using System;
using System.IO;
using System.Security.Cryptography;

namespace SshTransport
{
	/// <summary>
	/// A stream read byte by byte or in parts (the ZIP reader's streams): Available counts what is
	/// left, ReadByte gives a byte (-1 at the end), Read a part (the count, -1 at the end), Seek skips,
	/// Close ends it.
	/// </summary>
	internal abstract class DataStream
	{
		public virtual int Available() { return 0; }

		public virtual int ReadByte()
		{
			byte[] one = new byte[1];
			return Read(one, 0, 1) == 1 ? one[0] : -1;
		}

		public virtual int Read(byte[] buffer, int offset, int length)
		{
			int count = 0;
			while (count < length)
			{
				int value = ReadByte();
				if (value < 0) break;
				buffer[offset + count++] = (byte)value;
			}
			return count == 0 && length > 0 ? -1 : count;
		}

		public virtual long Seek(long count)
		{
			byte[] skip = new byte[4096];
			long skipped = 0;
			while (skipped < count)
			{
				int read = Read(skip, 0, (int)Math.Min(skip.Length, count - skipped));
				if (read <= 0) break;
				skipped += read;
			}
			return skipped;
		}

		public virtual void Close() { }

		/// <summary>The framework stream under this one, if any (h), its length (pe).</summary>
		public virtual Stream h { get { return null; } }
		public virtual long pe() { return Available(); }
		public int QM(byte[] buffer, int offset, int length) { int read = Read(buffer, offset, length); return read < 0 ? 0 : read; }
		public void pW() { Close(); }
		public virtual void Qx(byte[] buffer, int offset, int length) { throw new IOException("The stream cannot be written."); }
		public void pg(byte[] data) { Qx(data, 0, data.Length); }
	}

	/// <summary>A data stream as a framework stream (for the decompressors).</summary>
	internal sealed class DataStreamAdapter : Stream
	{
		private readonly DataStream source;

		public DataStreamAdapter(DataStream source) { this.source = source; }

		public override int Read(byte[] buffer, int offset, int count)
		{
			int read = source.Read(buffer, offset, count);
			return read < 0 ? 0 : read;
		}

		public override bool CanRead { get { return true; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return false; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
		public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
	}

	/// <summary>Where a ZIP writer's bytes go: Write and Flush hand them to a framework stream.</summary>
	internal class ZipWriteStream
	{
		private readonly Stream target;

		public ZipWriteStream() { }
		public ZipWriteStream(Stream target) { this.target = target; }

		public virtual void Write(byte[] data, int offset, int length) { target.Write(data, offset, length); }
		public virtual void Flush() { target.Flush(); }
	}

	/// <summary>A file of the ZIP reader: GetLength its length, GetLastWriteTicks its last write time (ticks).</summary>
	internal sealed class LocalFile
	{
		internal readonly string Path;

		public LocalFile(string path) { Path = path; }

		public long GetLength() { return new FileInfo(Path).Length; }
		public long GetLastWriteTicks() { return File.GetLastWriteTimeUtc(Path).Ticks; }
		public bool Exists() { return File.Exists(Path); }
		public void Delete() { File.Delete(Path); }
	}

	/// <summary>
	/// Random access to a ZIP archive (a file, bytes or a whole stream): Seek moves, ReadByte reads
	/// a byte, Read reads a part, GetLength gives the length, GetPosition the position, IsFile whether it is a file, Close
	/// closes it.
	/// </summary>
	internal sealed class ZipRandomReader
	{
		private readonly Stream stream;
		private readonly bool isFile;

		public ZipRandomReader(LocalFile file, string mode)
		{
			stream = new FileStream(file.Path, FileMode.Open, FileAccess.Read, FileShare.Read);
			isFile = true;
		}

		public ZipRandomReader(byte[] data) { stream = new MemoryStream(data, false); }

		public ZipRandomReader(DataStream source)
		{
			MemoryStream copy = new MemoryStream();
			byte[] buffer = new byte[4096];
			int read;
			while ((read = source.Read(buffer, 0, buffer.Length)) > 0) copy.Write(buffer, 0, read);
			copy.Position = 0;
			stream = copy;
		}

		public void Seek(long position) { stream.Position = position; }
		public void Close() { stream.Dispose(); }

		public byte ReadByte()
		{
			int value = stream.ReadByte();
			if (value < 0) throw new EndOfStreamException("Unexpected end of the Zip archive.");
			return (byte)value;
		}

		public int Read(byte[] buffer, int offset, int length)
		{
			int total = 0;
			while (total < length)
			{
				int read = stream.Read(buffer, offset + total, length - total);
				if (read <= 0) break;
				total += read;
			}
			return total;
		}

		public long GetLength() { return stream.Length; }
		public long GetPosition() { return stream.Position; }
		public bool IsFile() { return isFile; }
	}

	/// <summary>Reports a ZIP reading error (J: code, reserved, entry index, file, whether to go on, which it may change).</summary>
	internal class ZipErrorSink
	{
		public virtual void J(int code, int reserved, int index, string fileName, bool[] recoverable) { }
	}

	/// <summary>
	/// An entry of a ZIP archive's central directory, under the names the reader sets and reads:
	/// method (SetMethod, GetMethod as written, GetDecompressMethod the one to decompress with), CRC, sizes, DOS
	/// time, encrypted, flags, made by, attributes, index,
	/// local header offset, extra data, Zip64, strong encryption header, WinZip AES (its extra,
	/// key strength GetAesKeyStrength, AE-2 without CRC IsAe2), comment.
	/// </summary>
	internal sealed class ZipEntry
	{
		internal readonly string Name;
		private int method;
		private long crc, size, compressedSize, dosTime, localOffset;
		private bool encrypted, zip64, winZipAes;
		private int flags, versionMadeBy, externalAttributes, index;
		private byte[] extra = new byte[0], strongEncryption, aesExtra;
		private string comment = "";

		public ZipEntry(string name) { Name = name; }

		public void SetMethod(int value) { method = value; }
		public int GetMethod() { return winZipAes ? 99 : method; }
		public int GetDecompressMethod() { return winZipAes && aesExtra != null && aesExtra.Length >= 7 ? ZipFileReader.ReadUInt16At(aesExtra, 5) : method; }
		public void SetCrc(long value) { crc = value; }
		public long GetCrc() { return crc; }
		public void SetSize(long value) { size = value; }
		public long GetSize() { return size; }
		public void SetCompressedSize(long value) { compressedSize = value; }
		public long GetCompressedSize() { return compressedSize; }
		public void SetDosTime(int value) { dosTime = value & 4294967295L; }
		public long GetDosTime() { return dosTime; }
		public void SetEncrypted(bool value) { encrypted = value; }
		public bool IsEncrypted() { return encrypted; }
		public void SetFlags(int value) { flags = value; }
		public void SetVersionMadeBy(int value) { versionMadeBy = value; }
		public void SetExternalAttributes(int value) { externalAttributes = value; }
		public void SetIndex(int value) { index = value; }
		public void SetLocalOffset(long value) { localOffset = value; }
		public long GetLocalOffset() { return localOffset; }
		public void SetExtra(byte[] value) { extra = value; }
		public byte[] GetExtra() { return extra; }
		public void SetZip64(bool value) { zip64 = value; }
		public void SetStrongEncryption(byte[] value) { strongEncryption = value; }
		public bool HasStrongEncryption() { return strongEncryption != null && strongEncryption.Length > 0; }
		public void SetWinZipAes(bool value) { winZipAes = value; }
		public bool IsWinZipAes() { return winZipAes; }
		public void SetAesExtra(byte[] value) { aesExtra = value; }
		public int GetAesKeyStrength() { return aesExtra != null && aesExtra.Length >= 5 ? aesExtra[4] : 3; }
		public bool IsAe2() { return winZipAes && aesExtra != null && aesExtra.Length >= 2 && ZipFileReader.ReadUInt16At(aesExtra, 0) == 2; }
		public void SetComment(string value) { comment = value; }
	}

	/// <summary>The CRC-32 of ZIP entries: Ys adds bytes, LJ gives the value; Update steps one byte (the PKWARE keys use it).</summary>
	internal sealed class Crc32
	{
		private static readonly uint[] Table = BuildTable();
		private uint value = 0xffffffff;

		private static uint[] BuildTable()
		{
			uint[] table = new uint[256];
			for (uint n = 0; n < 256; n++)
			{
				uint c = n;
				for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xedb88320 ^ (c >> 1) : c >> 1;
				table[n] = c;
			}
			return table;
		}

		public static uint Update(uint crc, byte b) { return Table[(crc ^ b) & 0xff] ^ (crc >> 8); }

		public void Ys(byte[] buffer, int offset, int count)
		{
			for (int i = 0; i < count; i++) value = Update(value, buffer[offset + i]);
		}

		public uint LJ() { return value ^ 0xffffffff; }
	}

	/// <summary>The PKWARE (ZipCrypto) keys of a password: G gives the next key byte, b steps the keys with a plain byte.</summary>
	internal sealed class ZipCipherKeys
	{
		private uint key0 = 0x12345678, key1 = 0x23456789, key2 = 0x34567890;

		public ZipCipherKeys(byte[] password)
		{
			foreach (byte b in password) this.b(b);
		}

		public byte G()
		{
			ushort temp = (ushort)(key2 | 2);
			return (byte)((temp * (temp ^ 1)) >> 8);
		}

		public void b(byte plain)
		{
			key0 = Crc32.Update(key0, plain);
			key1 = (key1 + (key0 & 0xff)) * 134775813 + 1;
			key2 = Crc32.Update(key2, (byte)(key1 >> 24));
		}
	}

	/// <summary>A WinZip AES key strength (1, 2, 3 or 128, 192, 256): its salt and key sizes.</summary>
	internal sealed class AesKeySpec
	{
		public readonly int KeyLength;
		public readonly int SaltLength;

		public AesKeySpec(int strength)
		{
			int code = strength <= 3 ? strength : strength / 64 - 1;
			KeyLength = 8 + code * 8;
			SaltLength = 4 + code * 4;
		}
	}

	/// <summary>
	/// The WinZip AES keys of a password (PBKDF2 with HMAC-SHA1, 1000 rounds): P makes them with a
	/// new salt, Derive with a given one; S the salt, r the encryption key, E the authentication
	/// key, n the two-byte password check.
	/// </summary>
	internal sealed class AesKeyData
	{
		private byte[] salt, encryptionKey, authenticationKey, verifier;

		public void P(byte[] password, AesKeySpec spec) { Derive(password, spec, CryptoUtil.RandomBytes(spec.SaltLength)); }

		public void Derive(byte[] password, AesKeySpec spec, byte[] salt)
		{
			this.salt = salt;
			byte[] keys = new Rfc2898DeriveBytes(password, salt, 1000).GetBytes(spec.KeyLength * 2 + 2);
			encryptionKey = StringHelper.i(keys, 0, spec.KeyLength);
			authenticationKey = StringHelper.i(keys, spec.KeyLength, spec.KeyLength);
			verifier = StringHelper.i(keys, spec.KeyLength * 2, 2);
		}

		public byte[] S() { return salt; }
		public byte[] r() { return encryptionKey; }
		public byte[] E() { return authenticationKey; }
		public byte[] n() { return verifier; }
	}

	/// <summary>
	/// Reads a WinZip AES entry: its salt and password check, then the data decrypted, and at the
	/// end the ten-byte authentication code checked.
	/// </summary>
	internal sealed class ZipAesStream : DataStream
	{
		private readonly DataStream source;
		private readonly AesEncryptor cipher;
		private readonly Sha1Engine authenticator;
		private long remaining;
		private bool checkedCode;

		public ZipAesStream(DataStream source, byte[] password, int strength, long compressedSize, AesKeyData keys)
		{
			this.source = source;
			AesKeySpec spec = new AesKeySpec(strength);
			byte[] salt = ReadFully(spec.SaltLength);
			byte[] check = ReadFully(2);
			keys.Derive(password, spec, salt);
			if (keys.n()[0] != check[0] || keys.n()[1] != check[1]) throw new CryptoWrapException(105, "The password supplied is incorrect.");
			cipher = new AesEncryptor(keys.r());
			authenticator = new Sha1Engine(keys.E());
			authenticator.Initialize();
			remaining = compressedSize - spec.SaltLength - 2 - 10;
		}

		private byte[] ReadFully(int count)
		{
			byte[] data = new byte[count];
			int done = 0;
			while (done < count)
			{
				int read = source.Read(data, done, count - done);
				if (read <= 0) throw new CryptoWrapException(101, "Unexpected end of the encrypted entry.");
				done += read;
			}
			return data;
		}

		public override int Available() { return (int)remaining; }

		private byte[] plain = new byte[0];
		private int plainOffset;

		public override int Read(byte[] buffer, int offset, int length)
		{
			if (plainOffset == plain.Length)
			{
				if (remaining <= 0)
				{
					CheckCode();
					return -1;
				}
				// Whole 16-byte blocks (but the last) keep the counter in step with the data.
				int count = (int)Math.Min(4096, remaining);
				plain = ReadFully(count);
				authenticator.TransformBlock(plain, 0, plain.Length, plain, 0);
				cipher.f(plain);
				plainOffset = 0;
				remaining -= count;
			}
			int served = Math.Min(length, plain.Length - plainOffset);
			Array.Copy(plain, plainOffset, buffer, offset, served);
			plainOffset += served;
			return served;
		}

		private void CheckCode()
		{
			if (checkedCode) return;
			checkedCode = true;
			byte[] expected = ReadFully(10);
			authenticator.TransformFinalBlock(CryptoConstants.byt, 0, 0);
			for (int i = 0; i < 10; i++)
			{
				if (authenticator.Hash[i] != expected[i]) throw new CryptoWrapException(127, "The authentication code of the encrypted entry is incorrect.");
			}
		}

		public override void Close() { source.Close(); }
	}

	/// <summary>An entry under PKWARE strong encryption (its certificate and key headers): not read here, so it is refused.</summary>
	internal sealed class ZipAesDecryptStream : DataStream
	{
		public ZipAesDecryptStream(DataStream source, byte[] password, long compressedSize)
		{
			throw new CryptoWrapException(199, "Strong encryption is not supported.");
		}
	}

	/// <summary>A decompressor of a ZIP method: Open gives the data of a compressed stream.</summary>
	internal abstract class ZipDecoder
	{
		public abstract Stream Open(Stream compressed);
	}

	/// <summary>Deflate (method 8), by the framework.</summary>
	internal sealed class DeflateInflater : ZipDecoder
	{
		public override Stream Open(Stream compressed) { return new System.IO.Compression.DeflateStream(compressed, System.IO.Compression.CompressionMode.Decompress); }
	}

	/// <summary>Deflate64 (method 9), by SharpCompress.</summary>
	internal sealed class Deflate64Inflater : ZipDecoder
	{
		public override Stream Open(Stream compressed) { return new SharpCompress.Compressors.Deflate64.Deflate64Stream(compressed, SharpCompress.Compressors.CompressionMode.Decompress); }
	}

	/// <summary>PPMd (method 98), by SharpCompress: the entry starts with its two-byte properties.</summary>
	internal sealed class PpmdDecoder : ZipDecoder
	{
		private readonly long compressedSize;

		public PpmdDecoder(long compressedSize) { this.compressedSize = compressedSize; }

		public override Stream Open(Stream compressed)
		{
			byte[] properties = new byte[2];
			if (compressed.Read(properties, 0, 2) != 2) throw new CryptoWrapException(101, "Unexpected end of the PPMd entry.");
			return new SharpCompress.Compressors.PPMd.PpmdStream(new SharpCompress.Compressors.PPMd.PpmdProperties(properties), compressed, false);
		}
	}

	/// <summary>BZip2 (method 12), by SharpCompress.</summary>
	internal sealed class Bzip2Decoder : ZipDecoder
	{
		public override Stream Open(Stream compressed) { return new SharpCompress.Compressors.BZip2.BZip2Stream(compressed, SharpCompress.Compressors.CompressionMode.Decompress, false); }
	}

	/// <summary>
	/// The data of a compressed entry: its decoder reads the source, and at the end the CRC-32 of
	/// what came out is checked against the entry's (when asked to).
	/// </summary>
	internal class InflateStream : DataStream
	{
		private readonly DataStream source;
		private readonly Stream data;
		private readonly Crc32 checksum;
		private readonly int expectedCrc;

		public InflateStream(DataStream source, ZipDecoder decoder, int bufferSize, int expectedCrc, bool verify)
		{
			this.source = source;
			data = new BufferedStream(decoder.Open(new DataStreamAdapter(source)), bufferSize);
			this.expectedCrc = expectedCrc;
			if (verify) checksum = new Crc32();
		}

		public override int Read(byte[] buffer, int offset, int length)
		{
			int count = data.Read(buffer, offset, length);
			if (count <= 0) return -1;
			if (checksum != null) checksum.Ys(buffer, offset, count);
			return count;
		}

		public override void Close()
		{
			data.Dispose();
			source.Close();
			if (checksum != null && (uint)expectedCrc != checksum.LJ()) throw new CryptoWrapException(127, "The CRC checksum is incorrect.");
		}
	}

	/// <summary>The data of a BZip2 entry (an InflateStream over the BZip2 decoder).</summary>
	internal sealed class Bzip2Stream : InflateStream
	{
		public Bzip2Stream(DataStream source, Bzip2Decoder decoder, int bufferSize, int expectedCrc, bool verify) : base(source, decoder, bufferSize, expectedCrc, verify) { }
	}
}

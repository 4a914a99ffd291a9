/*
 * Reads a Zip archive from a file, a byte array or a stream. It scans back from the end for the
 * end-of-directory record and switches to the Zip64 records when marker values appear. It then
 * parses every central directory header into Entries. OpenEntryStream checks an entry's local
 * header against its directory entry and stacks a bounded reader, an optional decryption layer and
 * a decoder that checks the CRC. Every helper reads at Reader's current position, so the order of
 * Seek and Read calls matters throughout. Suspend, Resume and Reopen manage the file handle, and
 * Reopen rereads the directory if the file changed.
 */
using System;

namespace SshTransport {
	internal class ZipFileReader {
		internal ZipRandomReader Reader;
		internal ZipEntry[] Entries;
		private ZipErrorSink errorSink;
		public virtual void SetPassword(byte[] password)
		{
			Password = password;
		}
		/// <summary>
		/// Set when the file is larger than Zip32Max, when the end record holds a Zip64 marker, or
		/// when any entry holds one. Once true, every later entry that has extra data gets its
		/// Zip64 field applied.
		/// </summary>
		protected internal bool IsZip64 = false;
		private bool lenient = false;
		/// <summary>
		/// Created on the first WinZip AES entry and shared by every AES stream opened from this
		/// reader.
		/// </summary>
		internal AesKeyData AesInfo = null;
		internal long CentralDirectoryOffset = 0;
		internal string Encoding = "";
		internal string Comment = "";
		internal string FileName = "";
		private bool rawStreams = false;
		/// <summary>
		/// Empty by default, and OpenEntryStream refuses encrypted entries while its length is 0.
		/// </summary>
		protected internal byte[] Password = new byte[0];
		public int EntryCount = -1;
		/// <summary>
		/// Scratch space for FindExtraField when remove is set: it holds the extra bytes with the
		/// matched field cut out, and ApplyZip64Extra writes that back to the entry.
		/// </summary>
		internal byte[] ExtraData = null;
		/// <summary>
		/// Last-write ticks recorded by Suspend. Reopen rereads the directory when the file's
		/// current value differs, so the 0 left by Resume forces a reread unless the file reports
		/// 0.
		/// </summary>
		private long fileStamp = 0;
		private bool suspended = false;
		public ZipFileReader(ZipErrorSink errorSink) {
			this.errorSink = errorSink;
		}
		public ZipFileReader(string fileName, string encoding, ZipErrorSink errorSink, bool lenient) : this(errorSink)
		{
			this.lenient = lenient;
			Encoding     = encoding;
			FileName     = fileName;
			LocalFile file = new LocalFile(fileName);
			if (file.GetLength() > Zip32Max)
			{
				IsZip64 = true;
			}
			Reader = new ZipRandomReader(file, "r");
			// If reading the directory fails, the file handle is closed before the exception is
			// rethrown unchanged.
			try
			{
				this.ReadCentralDirectory();
			}
			catch (System.Exception)
			{
				Reader.Close();
				throw;
			}
		}
		public ZipFileReader(byte[] data, string encoding, ZipErrorSink errorSink, bool lenient) : this(errorSink)
		{
			this.lenient = lenient;
			Encoding     = encoding;
			FileName     = "";
			Reader       = new ZipRandomReader(data);
			this.ReadCentralDirectory();
		}
		public ZipFileReader(DataStream stream, string encoding, ZipErrorSink errorSink, bool lenient) : this(errorSink)
		{
			this.lenient = lenient;
			Encoding     = encoding;
			FileName     = "";
			Reader       = new ZipRandomReader(stream);
			this.ReadCentralDirectory();
		}
		public void SetRawStreams(bool raw)
		{
			rawStreams = raw;
		}
		/// <summary>
		/// Builds the value little-endian by walking from the last byte down; for example {0x34,
		/// 0x12} with length 2 gives 0x1234.
		/// </summary>
		private static long ReadLittleEndian(byte[] data, int offset, int length)
		{
			if (offset > data.Length - (length - 1))
			{
				throw new System.IO.IOException("Internal out of bounds error in ParseLeShort.");
			}
			long value = 0;
			for (int index = length - 1; index >= 0; index--)
			{
				value = value << 8 | data[offset + index] & 255;
			}
			return value;
		}
		public static int ReadUInt16At(byte[] data, int offset)
		{
			return (int) ReadLittleEndian(data, offset, 2);
		}
		public static long ReadUInt64At(byte[] data, int offset)
		{
			return ReadLittleEndian(data, offset, 8);
		}
		internal int ReadByte()
		{
			return Reader.ReadByte() & 255;
		}
		internal int ReadUInt16()
		{
			// C# evaluates operands left to right, so the first byte read becomes the low byte.
			return ReadByte() | ReadByte() << 8;
		}
		internal int ReadUInt32()
		{
			// The result is a signed int, so values of 2^31 and above come back negative; callers
			// mask with 4294967295L to get the unsigned value.
			return ReadUInt16() | ReadUInt16() << 16;
		}
		internal long ReadUInt64()
		{
			// Masking each half before widening stops a negative low half from filling the top 32
			// bits with ones.
			return ReadUInt32() & 4294967295L | (ReadUInt32() & 4294967295L) << 32;
		}
		internal string ReadString(int length)
		{
			byte[] data = new byte[length];
			Reader.Read(data, 0, data.Length);
			return Encoding.Equals("") ? StringHelper.D(data) : StringHelper.LD(data, Encoding);
		}
		/// <summary>
		/// Starts 20 bytes before endOffset (the first loop pass removes the +1) and steps
		/// backwards to a record with signature 117853008. That record gives the offset of the
		/// Zip64 directory record, from which EntryCount and CentralDirectoryOffset are replaced.
		/// </summary>
		internal void ReadZip64EndOfCentralDirectory(long endOffset)
		{
			long position = endOffset - 20 + 1;
			do
			{
				position--;
				// Uses the same search window as ReadCentralDirectory: no farther than 65557 bytes
				// from the end of the file.
				if (position < 0L || Reader.GetLength() - position > 65557L)
				{
					throw new CryptoWrapException(101, "The central directory was not found.");
				}
				Reader.Seek(position);
			} while (ReadUInt32() != 117853008);
			if (ReadUInt32() != 0)
			{
				throw new CryptoWrapException(101, "Archives spanning multiple disks are not supported.");
			}
			long zip64EndOffset = ReadUInt64();
			// When lenient is set, short-circuiting skips this read entirely; that is harmless
			// because the next step seeks to an absolute offset.
			if (!lenient && ReadUInt32() != 1)
			{
				throw new CryptoWrapException(101, "Archives spanning multiple disks are not supported.");
			}
			Reader.Seek(zip64EndOffset);
			if (ReadUInt32() != 101075792)
			{
				throw new CryptoWrapException(101, "The Zip64 central directory was not found.");
			}
			// Skips eight bytes and then two before the version check.
			ReadUInt64();
			ReadUInt16();
			int versionNeeded = ReadUInt16();
			if (!lenient && versionNeeded > 45)
			{
				throw new CryptoWrapException(101, "The archive was created using an unsupported version of Zip.");
			}
			// These eight bytes must all be zero, or the archive is treated as spanning disks.
			if (ReadUInt64() != 0)
			{
				throw new CryptoWrapException(101, "Archives spanning multiple disks are not supported.");
			}
			// Skips eight bytes before the total count, and eight more after it before
			// CentralDirectoryOffset.
			ReadUInt64();
			long entryCount = ReadUInt64();
			// Caps the count at one entry per 46 bytes of file and at int.MaxValue, so the cast
			// and the Entries allocation stay in range; for example, a 4600-byte file allows at
			// most 100 entries.
			if (entryCount < 0L || entryCount > Reader.GetLength() / 46L || entryCount > int.MaxValue)
			{
				throw new CryptoWrapException(101, "Invalid number of entries in the Zip64 central directory.");
			}
			EntryCount = (int) entryCount;
			ReadUInt64();
			CentralDirectoryOffset = ReadUInt64();
		}
		private byte[] ExtractZip64Extra()
		{
			return FindExtraField(ExtraData, 1, true);
		}
		/// <summary>
		/// Walks 4-byte id/size headers and returns the first matching body, or an empty array.
		/// Example: 28 bytes holding field 1 of size 16 at offset 0, then a field of size 4,
		/// returns those 16 bytes. With remove set, ExtraData becomes the last 8 bytes.
		/// </summary>
		private byte[] FindExtraField(byte[] data, int headerId, bool remove)
		{
			if (data.Length == 0)
			{
				return new byte[0];
			}
			if (data.Length < 4)
			{
				throw new CryptoWrapException(101, "Invalid format for extra data.");
			}
			int offset = 0;
			while (true)
			{
				if (offset == data.Length)
				{
					return new byte[0];
				}
				if (data.Length < offset + 4)
				{
					throw new CryptoWrapException(101, "Invalid format for extra data.");
				}
				int id   = ReadUInt16At(data, offset);
				int size = ReadUInt16At(data, offset + 2);
				if (id != headerId)
				{
					// A size that runs past the end pushes offset beyond data.Length, and the next
					// pass throws at the length check.
					offset += 4 + size;
					continue;
				}
				byte[] field = new byte[size];
				if (offset + 4 + size > data.Length)
				{
					throw new CryptoWrapException(101, "Unexpected end to extra data.");
				}
				ArrayUtil.Copy(data, offset + 4, field, 0, field.Length);
				if (remove)
				{
					ExtraData = new byte[data.Length - (field.Length + 4)];
					ArrayUtil.Copy(data, 0, ExtraData, 0, offset);
					ArrayUtil.Copy(data, offset + 4 + field.Length, ExtraData, offset, ExtraData.Length - offset);
				}
				return field;
			}
		}
		private void ApplyZip64Extra(ZipEntry entry)
		{
			ExtraData = entry.GetExtra();
			byte[] zip64 = ExtractZip64Extra();
			// The entry keeps its extra data with the Zip64 field removed.
			entry.SetExtra(ExtraData);
			if (zip64.Length > 0)
			{
				entry.SetZip64(true);
			}
			// Only values stored as 4294967295 are read from the Zip64 field, in the fixed order
			// size, compressed size, local offset. With size and local offset marked but not
			// compressed size, size comes from bytes 0 to 7 and the local offset from bytes 8 to
			// 15.
			int offset = 0;
			if (entry.GetSize() == 4294967295L)
			{
				entry.SetSize(ReadUInt64At(zip64, offset));
				offset += 8;
			}
			if (entry.GetCompressedSize() == 4294967295L)
			{
				entry.SetCompressedSize(ReadUInt64At(zip64, offset));
				offset += 8;
			}
			if (entry.GetLocalOffset() == 4294967295L)
			{
				entry.SetLocalOffset(ReadUInt64At(zip64, offset));
				offset += 8;
			}
		}
		/// <summary>
		/// The local Zip64 field must be exactly 16 bytes, size then compressed size: a shorter
		/// field fails inside ReadUInt64At and a longer one throws below. The entry is only a
		/// holder for the two values.
		/// </summary>
		private ZipEntry ParseLocalZip64Extra(byte[] extra)
		{
			ZipEntry entry = new ZipEntry("dummy");
			ExtraData = extra;
			byte[] zip64 = ExtractZip64Extra();
			int offset = 0;
			entry.SetSize(ReadUInt64At(zip64, offset));
			offset += 8;
			entry.SetCompressedSize(ReadUInt64At(zip64, offset));
			offset += 8;
			if (offset != zip64.Length)
			{
				throw new CryptoWrapException(101, "Invalid Zip64 Local Extra Data Header. [" + offset + "]");
			}
			return entry;
		}
		/// <summary>
		/// Steps down one byte at a time and returns the highest offset at or below position that
		/// carries the central header signature, or -1.
		/// </summary>
		internal long FindCentralDirectoryHeader(long position)
		{
			for (; position >= 0; position--)
			{
				Reader.Seek(position);
				if (ReadUInt32() == 33639248)
				{
					return position;
				}
			}
			return -1;
		}
		/// <summary>
		/// Scans upward from offset 0 to Reader's current position, counting local header
		/// signatures, and returns the offset of match number index (counting from 0), or -1.
		/// </summary>
		internal long FindLocalHeaderOffset(int index)
		{
			long limit = Reader.GetPosition();
			int found  = -1;
			for (long position = 0; position < limit - 4; position++)
			{
				Reader.Seek(position);
				if (ReadUInt32() == 67324752)
				{
					found++;
					if (found == index)
					{
						return position;
					}
					position += 4;
				}
			}
			return -1;
		}
		internal void ReadCentralDirectory()
		{
			// The fields read below reach endOffset + 22, so the scan starts at the last offset
			// where such a record fits.
			long searchPosition = Reader.GetLength() - 22;
			do
			{
				if (searchPosition < 0L || Reader.GetLength() - searchPosition > 65557L)
				{
					throw new CryptoWrapException(101, "The central directory was not found.");
				}
				// The post-decrement leaves searchPosition one below the matched offset, and the
				// recovery scan later starts from there.
				Reader.Seek(searchPosition--);
			} while (ReadUInt32() != 101010256);
			long endOffset = Reader.GetPosition() - 4;
			if (ReadUInt16() != 0)
			{
				throw new CryptoWrapException(101, "Archives spanning multiple disks are not supported.");
			}
			Reader.Seek(endOffset + 10);
			EntryCount = ReadUInt16();
			Reader.Seek(endOffset + 16);
			CentralDirectoryOffset = ReadUInt32() & 4294967295L;
			// Either marker value hands both fields over to the Zip64 records.
			if (CentralDirectoryOffset == 4294967295L || EntryCount == 65535)
			{
				IsZip64 = true;
				ReadZip64EndOfCentralDirectory(endOffset);
			}
			// The comment length is read from the end record itself, even after the Zip64 path has
			// moved Reader.
			Reader.Seek(endOffset + 20);
			int archiveCommentLength = ReadUInt16();
			if (archiveCommentLength > 0)
			{
				Comment = ReadString(archiveCommentLength);
			}
			Reader.Seek(CentralDirectoryOffset);
			Entries = new ZipEntry[EntryCount];
			bool recovered = false;
			for (int index = 0; index < EntryCount; index++)
			{
				// Name, extra and comment follow each fixed header in that order, so after reading
				// them Reader sits at the next header.
				long headerOffset = Reader.GetPosition();
				if (ReadUInt32() != 33639248)
				{
					// Only one recovery is allowed: the scan runs down from just below the end
					// record, and index-- cancels the loop increment so the same entry is retried
					// there. A second bad signature throws.
					if (!recovered)
					{
						recovered = true;
						long found = FindCentralDirectoryHeader(searchPosition);
						if (found >= 0)
						{
							CentralDirectoryOffset = found;
							Reader.Seek(CentralDirectoryOffset);
							index--;
							continue;
						}
					}
					throw new CryptoWrapException(101, "Wrong central directory signature.");
				}
				// Fields are read at fixed offsets from headerOffset; after the read at +42,
				// Reader sits at +46, where the name begins.
				Reader.Seek(headerOffset + 6);
				int versionMadeBy = ReadUInt16();
				Reader.Seek(headerOffset + 8);
				int flags          = ReadUInt16();
				bool encrypted     = (flags & 1) == 1;
				int method         = ReadUInt16();
				int dosTime        = ReadUInt32();
				int crc            = ReadUInt32();
				long compressedSize = ReadUInt32() & 4294967295L;
				long size          = ReadUInt32() & 4294967295L;
				int nameLength     = ReadUInt16();
				int extraLength    = ReadUInt16();
				int commentLength  = ReadUInt16();
				ReadUInt16();
				ReadUInt16();
				int externalAttributes = ReadUInt32();
				Reader.Seek(headerOffset + 42);
				long localOffset = ReadUInt32() & 4294967295L;
				// Any marked field sets IsZip64 for this entry and every later one.
				if (localOffset == 4294967295L || compressedSize == 4294967295L || size == 4294967295L)
				{
					IsZip64 = true;
				}
				// A zero local offset is accepted for the first entry. Otherwise the local header
				// numbered index is searched for, and Reader is put back afterwards so the name is
				// read from the right place.
				if (localOffset == 0 && (recovered || index > 0))
				{
					long current = Reader.GetPosition();
					long located = FindLocalHeaderOffset(index);
					if (located >= 0)
					{
						localOffset = located;
					}
					Reader.Seek(current);
				}
				ZipEntry entry = new ZipEntry(ReadString(nameLength));
				// Method 99 only sets the AES flag; SetMethod is not called for it.
				if (method == 99)
				{
					entry.SetWinZipAes(true);
				}
				else
				{
					entry.SetMethod(method);
				}
				// crc was read as a signed int, and the mask restores the unsigned value; for
				// example -1 becomes 4294967295.
				entry.SetCrc(crc & 4294967295L);
				entry.SetSize(size);
				entry.SetCompressedSize(compressedSize);
				entry.SetDosTime(dosTime);
				entry.SetEncrypted(encrypted);
				entry.SetFlags(flags);
				entry.SetVersionMadeBy(versionMadeBy);
				entry.SetExternalAttributes(externalAttributes);
				entry.SetIndex(index);
				entry.SetLocalOffset(localOffset);
				if (extraLength > 0)
				{
					byte[] extra = new byte[extraLength];
					Reader.Read(extra, 0, extraLength);
					entry.SetExtra(extra);
					if (IsZip64)
					{
						ApplyZip64Extra(entry);
					}
					// Extra field 23 is looked up only when the flag bit with value 64 is set.
					if ((flags & 64) != 0)
					{
						byte[] strongEncryption = FindExtraField(extra, 23, false);
						if (strongEncryption != null && strongEncryption.Length > 0)
						{
							entry.SetStrongEncryption(strongEncryption);
						}
					}
					if (entry.IsWinZipAes())
					{
						byte[] aesExtra = FindExtraField(extra, 39169, false);
						entry.SetAesExtra(aesExtra);
						// A single AesKeyData is created, for the first AES entry, and reused for
						// later ones.
						if (AesInfo == null)
						{
							AesInfo = new AesKeyData();
						}
					}
				}
				if (commentLength > 0)
				{
					entry.SetComment(ReadString(commentLength));
				}
				Entries[index] = entry;
			}
		}
		public ZipEntry GetEntry(int index)
		{
			return Entries[index];
		}
		/// <summary>
		/// The flag goes to errorSink in a one-element array and is read back after the call. The
		/// error is thrown only if the element is false at that point.
		/// </summary>
		protected internal void ReportError(bool recoverable, CryptoWrapException error, int index)
		{
			bool[] recoverableFlag = new bool[1];
			recoverableFlag[0] = recoverable;
			errorSink.J(error.y(), 0, index, FileName, recoverableFlag);
			if (!recoverableFlag[0])
			{
				throw error;
			}
		}
		/// <summary>
		/// Checks the local header against the directory entry and returns where the data starts:
		/// headerOffset + 30 + name length + extra length, for example 1000 + 30 + 8 + 20 = 1058.
		/// </summary>
		private long ReadLocalHeader(ZipEntry entry, int index)
		{
			long headerOffset = entry.GetLocalOffset();
			Reader.Seek(headerOffset);
			if (ReadUInt32() != 67324752)
			{
				ReportError(false, new CryptoWrapException(101, "Wrong local header signature"), index);
			}
			Reader.Seek(headerOffset + 6);
			int flags = ReadUInt16();
			if (entry.IsEncrypted() != ((flags & 1) == 1))
			{
				ReportError(false, new CryptoWrapException(101, "Encryption bit mismatch"), index);
			}
			if (entry.GetMethod() != ReadUInt16())
			{
				ReportError(false, new CryptoWrapException(101, "Compression method mismatch"), index);
			}
			long dosTime = ReadUInt32();
			// A zero time in the local header is not compared, and a mismatch is reported as
			// recoverable.
			if (dosTime != 0 && entry.GetDosTime() != dosTime)
			{
				ReportError(true, new CryptoWrapException(101, "Dos time mismatch"), index);
			}
			Reader.Seek(headerOffset + 26);
			int nameLength  = ReadUInt16();
			int extraLength = ReadUInt16();
			long dataOffset = headerOffset + 30L + nameLength + extraLength;
			// When the flag bit with value 8 is set, the CRC and sizes are not checked and the
			// data offset is returned at once.
			if ((flags & 8) == 8)
			{
				return dataOffset;
			}
			long size           = 0;
			long compressedSize = 0;
			Reader.Seek(headerOffset + 14);
			if (entry.GetCrc() != (ReadUInt32() & 4294967295L))
			{
				ReportError(false, new CryptoWrapException(101, "CRC mismatch"), index);
			}
			long localCompressedSize = ReadUInt32() & 4294967295L;
			long localSize           = ReadUInt32() & 4294967295L;
			if (localCompressedSize != 4294967295L)
			{
				compressedSize = localCompressedSize;
			}
			if (localSize != 4294967295L)
			{
				size = localSize;
			}
			// A 4294967295 in either field means both sizes are taken from the local Zip64 extra
			// field, replacing the values kept above.
			if (localCompressedSize == 4294967295L || localSize == 4294967295L)
			{
				Reader.Seek(headerOffset + 30 + nameLength);
				byte[] extra = new byte[extraLength];
				for (int position = 0; position < extraLength; position++)
				{
					extra[position] = Reader.ReadByte();
				}
				ZipEntry zip64 = ParseLocalZip64Extra(extra);
				compressedSize = zip64.GetCompressedSize();
				size           = zip64.GetSize();
			}
			if (size != entry.GetSize())
			{
				ReportError(false, new CryptoWrapException(101, "Decompressed size mismatch in local header"), index);
			}
			if (compressedSize != entry.GetCompressedSize())
			{
				ReportError(false, new CryptoWrapException(101, "Ccompressed size mismatch in local header"), index);
			}
			return dataOffset;
		}
		public DataStream OpenEntryStream(int index)
		{
			if (Entries == null)
			{
				throw new CryptoWrapException(199, "Zip file has closed");
			}
			ZipEntry entry  = GetEntry(index);
			long dataOffset = this.ReadLocalHeader(entry, index);
			int method      = entry.GetDecompressMethod();
			// The base stream reads exactly the compressed size from the data offset. The AES flag
			// is checked before strong encryption, and ZipCryptoDecryptStream handles every other
			// encrypted entry.
			DataStream stream = new ZipEntryStream(Reader, dataOffset, entry.GetCompressedSize());
			if (entry.IsEncrypted())
			{
				if (Password.Length == 0)
				{
					throw new CryptoWrapException(105, "A password is required, but was not supplied.");
				}
				if (entry.IsWinZipAes())
				{
					stream = new ZipAesStream(stream, Password, entry.GetAesKeyStrength(), entry.GetCompressedSize(), AesInfo);
				}
				else if (entry.HasStrongEncryption())
				{
					stream = new ZipAesDecryptStream(stream, Password, entry.GetCompressedSize());
				}
				else
				{
					stream = new ZipCryptoDecryptStream(stream, Password, entry.GetCrc(), entry.GetDosTime());
				}
			}
			// Entries reporting IsAe2 skip the CRC comparison.
			bool verifyCrc = !entry.IsAe2();
			DataStream result;
			// The decoder is chosen from GetDecompressMethod, not GetMethod; any number other than
			// these five throws CryptoWrapException 199.
			switch (method) {
				case 0:
					result = new ZipCrcCheckStream(stream, (int) (entry.GetCrc() & 4294967295L), verifyCrc);
					break;
				case 8:
					result = new InflateStream(stream, new DeflateInflater(), 4096, (int) (entry.GetCrc() & 4294967295L), verifyCrc);
					break;
				case 9:
					result = new InflateStream(stream, new Deflate64Inflater(), 4096, (int) (entry.GetCrc() & 4294967295L), verifyCrc);
					break;
				case 98:
					result = new InflateStream(stream, new PpmdDecoder(entry.GetCompressedSize()), 4096, (int) (entry.GetCrc() & 4294967295L), verifyCrc);
					break;
				case 12:
					result = new Bzip2Stream(stream, new Bzip2Decoder(), 4096, (int) (entry.GetCrc() & 4294967295L), verifyCrc);
					break;
				default:
					throw new CryptoWrapException(199, "Unsupported compression method");
			}
			return result;
		}
		public virtual void Close()
		{
			// A suspended reader is already closed. Clearing Entries makes OpenEntryStream report
			// the file as closed.
			if (!suspended)
			{
				Reader.Close();
			}
			Entries = null;
		}
		public void Suspend()
		{
			Reader.Close();
			suspended = true;
			// Only file-backed readers record last-write ticks, which Reopen compares later.
			if (Reader.IsFile())
			{
				fileStamp = new LocalFile(FileName).GetLastWriteTicks();
			}
		}
		public void Resume()
		{
			// If the reader was not suspended, Reader is closed here instead; either way fileStamp
			// is reset.
			if (suspended)
			{
				suspended = false;
			}
			else
			{
				Reader.Close();
			}
			fileStamp = 0;
		}
		public void Reopen()
		{
			// Readers built on a byte array or a stream are left untouched.
			if (!Reader.IsFile())
			{
				return;
			}
			suspended = false;
			LocalFile file = new LocalFile(FileName);
			Reader = new ZipRandomReader(file, "r");
			// When the ticks differ, the directory is reread. If that fails, Entries stays null
			// and the new handle is closed before the exception is rethrown.
			if (fileStamp != new LocalFile(FileName).GetLastWriteTicks())
			{
				Entries = null;
				try
				{
					this.ReadCentralDirectory();
				}
				catch (System.IO.IOException)
				{
					Reader.Close();
					throw;
				}
			}
		}
		/// <summary>
		/// The largest unsigned 32-bit value, which also serves as the marker value compared
		/// against throughout this class.
		/// </summary>
		internal static long Zip32Max = 4294967295L;
	}
}

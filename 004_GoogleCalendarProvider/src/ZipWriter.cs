/*
 * Writes zip archives: ZipWriter and ZipStreamWriter forward every call to a ZipWriterCore, which
 * writes each local header, the entry data (stored, chunked through t, or via the base class
 * Write), optional encryption, the CRC and sizes, and at the end the central directory and end
 * records. The core writes zero placeholders in each local header and records named marks
 * ("descriptor", "zip64header") in its sink. After the data, it seeks back to patch those fields
 * where the sink allows it, and otherwise appends a data-descriptor record. ZipMarkedStream wraps
 * a RawOutputStream, while ZipBufferedStream wraps a ContentStream plus an optional IEntryDataSink
 * that receives a copy of every byte. Per entry the order is PutNextEntry, Write, CloseEntry, then
 * WriteCentralDirectory or Finish once; after that the entry list is null and PutNextEntry throws.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace GoogleCalendarProvider
{
	// Zip-Outputstream. Alle Daten, die in diesen Stream geschrieben werden,
	// werden in einem Zip-,Jar-,Ear- oder Warfile kodiert.
	internal sealed class ZipWriter : IZipArchiveWriter
	{
		// Ruft die Methode zugehörend zu der übereinstimmenden Methode von ZipWriterCore.
		private ZipWriterCore core;

		public void CloseEntry()
		{
			core.CloseEntry();
		}
		public void WriteCentralDirectory()
		{
			core.WriteCentralDirectory();
		}
		public void Finish()
		{
			core.Finish();
		}
		public void SetZip64Enabled(bool enabled)
		{
			core.SetZip64Enabled(enabled);
		}



		public void PutNextEntry(ZipEntry entry)
		{
			core.PutNextEntry(entry);
		}


		public void WriteByte(int a)
		{
			// Wraps the byte in a one-element array so it takes the same path as Write, including
			// CRC update and byte counting in the core.
			byte[] buffer = new byte[1];
			buffer[0] = (byte)a;
			Write(buffer, 0, 1);
		}


		public void Write(byte[] buffer, int off, int len)
		{
			core.Write(buffer, off, len);
		}

		public void SetComment(string text)
		{
			core.SetComment(text);
		}

		public void SetArchiveOffset(long offset)
		{
			core.SetArchiveOffset(offset);
		}

		public void SetCompressionLevel(int level)
		{
			core.T(level);
		}
		/// <summary>
		/// Reaches through the core's sink field w; the value becomes the sink's closeStream flag,
		/// and true makes the sink's Close also close the wrapped output.
		/// </summary>
		public void SetOutputLeaveOpen(bool leaveOpen)
		{
			((ZipWriterBase)core).w.SetLeaveOpen(leaveOpen);
		}
		public ZipWriter(RawOutputStream stream, IZipHost host, string encoding)
		{
			core = new ZipWriterCore(new ZipMarkedStream(stream), host, encoding);
		}
		public void MarkRestore()
		{
			core.MarkRestore();
		}
	}

	/// <summary>
	/// Holds per-archive state: finished entries, the entry in progress, its uncompressed byte
	/// count and CRC, and archiveOffset, the position where the next local header starts.
	/// </summary>
	internal sealed class ZipWriterCore : ZipWriterBase, IEntryDataSink
	{
		/// <summary>
		/// Twelve encrypted check bytes from InitEncryption, written ahead of the entry data;
		/// CloseEntry adds their length to the compressed size.
		/// </summary>
		internal byte[] encryptionHeader;
		bool zip64Enabled = false;
		/// <summary>
		/// Set by SetArchiveOffset, stamped on each entry through Ea, advanced by CloseEntry and
		/// WriteDataDescriptor, and written as the directory start in the end records.
		/// </summary>
		internal long archiveOffset = 0;
		string archiveComment = "";

		internal long entryBytesWritten = 0;
		CallbackList entries = new CallbackList();
		ZipEncryptionOptions encryptionOptions = null;
		Crc32 crc = new Crc32();


		internal string encodingName = "";
		ZipEntry currentEntry = null;
		public ZipWriterCore(ZipDataSink sink, IZipHost host, string encoding) : base(sink, host)
		{
			encodingName = encoding;
			// Registers this core with the host through nA only when the host implements
			// IZipNotifier.
			if (host is IZipNotifier)
			{
				((IZipNotifier)host).nA(this);
			}
		}


		public void SetComment(string text)
		{
			archiveComment = text;
		}

		public void SetZip64Enabled(bool enabled)
		{
			zip64Enabled = enabled;
		}

		public void SetArchiveOffset(long offset)
		{
			archiveOffset = offset;
		}

		/// <summary>
		/// An EJ value other than -1 is used unchanged. Otherwise bits are added: 1 when Z is true,
		/// 8 when the sink's CanSeek returns true, 2048 when TK rejects the encoding name, and for
		/// methods 8 or 9 the U value selects 6, 4 or 2 for U values 1, 2 or 6. Example: Z true,
		/// method 8, U 2, rest false gives 1 | 4 = 5.
		/// </summary>
		int GetGeneralPurposeFlags(ZipEntry entry)
		{
			int result;
			if (entry.EJ() != -1)
			{
				result = entry.EJ();
			}
			else
			{
				int flags = 0;
				if (entry.Z())
				{
					flags |= 1;

				}
				if (base.w.CanSeek())
				{
					flags |= 8;
				}
				if (!ZipEncoding.TK(encodingName))
				{
					flags |= 2048;
				}
				if ((entry.g() == 8 || entry.g() == 9))
				{
					if (entry.U() == 1)
					{
						flags |= 6;
					}
					else if (entry.U() == 2)
					{
						flags |= 4;
					}
					else if (entry.U() == 6)
					{
						flags |= 2;
					}
				}
				result = flags;
			}
			return result;
		}

		public void MarkRestore()
		{
			// Does nothing unless the sink is a ZipMarkedStream.
			if (base.w is ZipMarkedStream)
			{
				((ZipMarkedStream)base.w).AddMark("restore");
			}
		}

		public void PutNextEntry(ZipEntry entry)
		{
			// A null list means the central directory was already written.
			if (entries == null)
			{
				throw new ExceptionMessages(199, "Can't put another zip entry -- stream was finished!");
			}

			int method = entry.g();
			if (method == 0)
			{
				entry.p(entry.L());
			}
			// An open entry is closed first, so callers may call PutNextEntry repeatedly without
			// CloseEntry.
			if (currentEntry != null)
			{
				CloseEntry();
			}

			entry.Ea(archiveOffset);
			entry.Q(method);

			// Local file header signature 0x04034b50.
			S(67324752);
			x(entry.tv()); // version required to extract
			x(GetGeneralPurposeFlags(entry));
			x(entry.v());
			S(entry.tD());

			// The mark sits on the CRC field; the three zeros hold CRC, compressed and
			// uncompressed size until WriteDataDescriptor patches or replaces them.
			base.w.AddMark("descriptor");
			this.S(0);
			this.S(0);
			this.S(0);

			// write filename
			byte[] name = EncodeName(entry.a());

			if (entry.EY())
			{
				entry.tf();
			}

			int extraLength = entry.EZ().Length;
			// Twenty bytes are reserved for a zip64 extra field (id, length and two eight-byte
			// sizes), filled later through the "zip64header" mark.
			int zip64ExtraLength = entry.Y() ? 20 : 0;

			x(name.Length);
			x(extraLength + zip64ExtraLength);

			base.w.Write(name, 0, name.Length);
			if (entry.Y())
			{
				base.w.AddMark("zip64header");
				this.S(0);
				this.H(0);
				this.H(0);
			}

			base.w.Write(entry.EZ(), 0, extraLength);
			currentEntry = entry;
			entryBytesWritten = 0;
			// Byte count and CRC restart for each entry before any data arrives.
			crc.r();

			// Only methods 8, 98 and 12 prepare t here; CloseEntry reads the compressed size of
			// these same methods from t.J.
			switch (method)
			{
				case 8:
				case 98:
				case 12:
					t.ms();
					break;
			}




			// Three cases: Z false leaves no cipher; EY true replaces the sink with a
			// ZipEncryptedStream around it, which CloseEntry unwraps; otherwise a ZipCipher is set
			// up and its 12-byte header written right after the local header.
			if (!entry.Z())
			{
				djv = null;
			}
			else
			{
				if (entry.EY())
				{
					// The options object is created once and shared by later entries; a non-empty
					// Ep is stored in csp and forces B to true.
					if (encryptionOptions == null)
					{
						encryptionOptions = new ZipEncryptionOptions();
						encryptionOptions.B(entry.ED() == false);
					}
					if (entry.Ep() != null && entry.Ep().Length > 0)
					{
						encryptionOptions.csp = entry.Ep();
						encryptionOptions.B(true);
					}
					base.w = new ZipEncryptedStream(base.w, entry.Ef(), entry.EL(), encryptionOptions);
					djv = null;
				}
				else
				{
					InitEncryption(entry.EL(), entry.D(), entry.tD(), (entry.p()));
					base.w.Write(encryptionHeader, 0, encryptionHeader.Length);
				}
			}
		}

		/// <summary>
		/// Fills 12 random bytes, replaces the last one or two with check bytes, then encrypts in
		/// place: each output byte is the plain byte XOR djv.M(), and djv.p receives the plain
		/// byte, advancing the cipher as Write does for data. Example: crcValue 0x12345678 without
		/// useTime sets bytes 10 and 11 to 0x34 and 0x12.
		/// </summary>
		private void InitEncryption(byte[] key, long crcValue, int time, bool useTime)
		{
			djv = new ZipCipher(key);
			encryptionHeader = new byte[12];
			using (RandomNumberGenerator randgen = RandomNumberGenerator.Create())
			{
				randgen.GetBytes(encryptionHeader);
			}
			if (useTime)
			{
				encryptionHeader[11] = (byte)(time >> 8);
			}
			else
			{
				encryptionHeader[10] = (byte)(crcValue >> 16);
				encryptionHeader[11] = (byte)(crcValue >> 24);
			}

			for (int i = 0; i < 12; i++)
			{
				byte val = (byte)(encryptionHeader[i] ^ djv.M());
				djv.p(encryptionHeader[i]);
				encryptionHeader[i] = val;
			}
		}

		public void CloseEntry()
		{
			if (currentEntry == null) throw new ExceptionMessages(199, "current entry is null");

			// For methods 8, 98 and 12 the base class WriteCentralDirectory runs before t.J is
			// read as the compressed size.
			if (currentEntry.g() == 8 || currentEntry.g() == 98 || currentEntry.g() == 12)
			{
				base.WriteCentralDirectory();
			}
			long compressedSize;
			if (currentEntry.g() == 8 || currentEntry.g() == 98 || currentEntry.g() == 12)
			{
				compressedSize = this.t.J();
			}
			else
			{
				compressedSize = entryBytesWritten;
			}

			// With the classic cipher the CRC is stored only when p is true and the 12 header
			// bytes count toward the compressed size; with EY the sink is unwrapped, its a() bytes
			// are added and the CRC is set to 0.
			if (currentEntry.EL().Length > 0 && currentEntry.Z())
			{
				if (!currentEntry.EY())
				{
					if (currentEntry.p())
					{
						currentEntry.v(crc.Es());
					}
					compressedSize += encryptionHeader.Length;
				}
				else
				{
					ZipEncryptedStream encryptedStream = (ZipEncryptedStream)base.w;
					base.w = encryptedStream.o();
					compressedSize += encryptedStream.a();
					currentEntry.v(0);
				}
			}
			else
			{
				currentEntry.v(crc.Es());
			}

			currentEntry.K(entryBytesWritten);
			currentEntry.p(compressedSize);
			// Moves archiveOffset past this entry: data plus the 30-byte fixed header, name, extra
			// field and any 20-byte zip64 field. Example: 5-byte name, no extras, 100 data bytes
			// gives 135.
			archiveOffset += compressedSize;
			archiveOffset += 30 + EncodeName(currentEntry.a()).Length + currentEntry.EZ().Length + (currentEntry.Y() ? 20 : 0);

			WriteDataDescriptor();

			// The entry joins the central-directory list only after its descriptor is written.
			entries.Add(currentEntry);
			currentEntry = null;
		}

		/// <summary>
		/// Appends a descriptor record when p is true or no "descriptor" mark can be reached,
		/// returning to the end first if it did seek. The record is signature, CRC and two sizes of
		/// 8 bytes each when zip64Enabled, else 4 bytes each, for 24 or 16 bytes, added to
		/// archiveOffset and passed to EY. Otherwise it overwrites the placeholders in place.
		/// </summary>
		public void WriteDataDescriptor()
		{
			bool hasDescriptorMark = base.w.SeekToMark("descriptor");
			long compressedSize = currentEntry.J();
			entryBytesWritten = currentEntry.L();

			if (currentEntry.p() == true || !hasDescriptorMark)
			{
				if (hasDescriptorMark)
				{
					base.w.RewindToMark();
				}
				S(134695760); // EXT_SIG
				S((int)currentEntry.D());

				if (zip64Enabled)
				{
					H(compressedSize);
					H(entryBytesWritten);
				}
				else
				{
					S((int)compressedSize);
					S((int)entryBytesWritten);
				}
				archiveOffset += 16;
				if (zip64Enabled) archiveOffset += 8;
				base.w.Flush();
				currentEntry.EY(zip64Enabled ? 24 : 16);
			}
			else if (hasDescriptorMark)
			{
				S((int)currentEntry.D());
				if (!currentEntry.Y())
				{
					S((int)compressedSize);
					S((int)entryBytesWritten);
				}
				else
				{
					// Zip64 entries get 0xFFFFFFFF in both size fields. The first rewind matters:
					// SeekToMark saves the current position as the return point, so it must be the
					// end of data, not the descriptor field.
					S(-1);
					S(-1);
					base.w.RewindToMark();
					base.w.SeekToMark("zip64header");
					this.x(1);
					this.x(16);
					this.H(entryBytesWritten);
					this.H(compressedSize);
				}
				base.w.RewindToMark();
			}
		}

		/// <summary>
		/// The CRC is updated only when EL is empty or p is true; entryBytesWritten counts
		/// uncompressed bytes for every method.
		/// </summary>
		public override void Write(byte[] buffer, int offset, int count)
		{
			if (currentEntry == null)
				throw new ExceptionMessages(199, "current entry is null");

			if (currentEntry.EL().Length == 0 || currentEntry.p())
			{
				crc.lO(buffer, offset, count);
			}

			if (currentEntry.g() == 0)
			{ // STORED
				// Encrypts in place, so the caller's buffer holds ciphertext afterwards.
				if (currentEntry.Eg())
				{
					for (int i = offset; i < offset + count; i++)
					{
						byte val = (byte)(buffer[i] ^ djv.M());
						djv.p(buffer[i]);
						buffer[i] = val;
					}
				}

				base.w.Write(buffer, offset, count);
			}
			else if (currentEntry.g() == 12)
			{ // BZIP2
				WriteBzip2(buffer, offset, count);
			}
			else
			{
				base.Write(buffer, offset, count);
			}

			entryBytesWritten += count;
		}

		/// <summary>
		/// Feeds t in chunks of at most 1000 bytes, each followed by t.lj(null, 0, 0); 2500 bytes
		/// go as 1000, 1000 and 500.
		/// </summary>
		private void WriteBzip2(byte[] buffer, int offset, int count)
		{
			while (count > 0)
			{
				int chunk = (count < 1000 ? count : 1000);
				t.e(buffer, offset, chunk);
				t.lj(null, 0, 0);
				offset += chunk;
				count -= chunk;
			}


		}

		/// <summary>
		/// Any exception from J is caught and dropped, so the caller's write continues.
		/// </summary>
		public void ProcessData(byte[] b, int offset, int count)
		{
			try
			{
				J(b, count);

			}
			catch (Exception)
			{
			}
		}
		/// <summary>
		/// Empty encodingName uses Tx, otherwise ec with that encoding; an ExceptionMessages
		/// becomes an IOException naming the encoding. Used for entry names, entry comments and the
		/// archive comment.
		/// </summary>
		private byte[] EncodeName(string name)
		{
			byte[] encoded;
			try
			{
				if (encodingName.Equals(""))
					encoded = ZipEncoding.Tx(name);
				else
					encoded = ZipEncoding.ec(name, encodingName);
			}
			catch (ExceptionMessages)
			{
				throw new System.IO.IOException("Invalid encoding " + encodingName + ".");
			}
			return encoded;
		}

		/// <summary>
		/// Needs both the entry's Y and the writer's zip64Enabled.
		/// </summary>
		private void EnsureZip64(ZipEntry entry)
		{
			if (!entry.Y())
				throw new System.IO.IOException("Expected to be writing Zip64 format archive.");

			if (!zip64Enabled)
				throw new System.IO.IOException("Expected to be writing Zip64 format archive.");
		}

		/// <summary>
		/// Zip64 end record (0x06064b50) with size 44, versions 45, zero disk fields, counts,
		/// directory size and start, then the locator (0x07064b50) pointing just past the directory
		/// with one disk in total.
		/// </summary>
		public void WriteZip64EndRecord(int entryCount, int directorySize)
		{
			this.S(101075792);
			this.H(44);
			this.x(45);
			this.x(45);
			this.H(0);
			this.H(entryCount);
			this.H(entryCount);
			this.H(directorySize);
			this.H(archiveOffset);
			this.S(117853008);
			this.S(0);
			this.H(archiveOffset + directorySize);
			this.S(1);
		}

		/// <summary>
		/// Runs once: afterwards entries is null and later calls return at once.
		/// </summary>
		public override void WriteCentralDirectory()
		{
			if (entries == null) return;

			if (currentEntry != null)
				CloseEntry();

			byte[] archiveCommentBytes = EncodeName(archiveComment);

			int size = 0;
			for (int d = 0; d < entries.v(); d++)
			{
				ZipEntry entry = (ZipEntry)entries.D(d);
				int extraLength = 0;

				int method = entry.v();

				// Central directory header signature 0x02014b50.
				S(33639248);
				x(entry.tv());
				x(entry.tv());
				x(this.GetGeneralPurposeFlags(entry));
				x((int)(short)method);
				S(entry.tD());
				S((int)entry.D());

				long compressedSize = entry.J();
				if (compressedSize > ZipConstants.g)
				{
					EnsureZip64(entry);
					this.S(-1);
					extraLength += 8;
				}
				else
				{
					this.S((int)compressedSize);
				}

				long uncompressedSize = entry.L();
				if (uncompressedSize > ZipConstants.g)
				{
					EnsureZip64(entry);
					this.S(-1);
					extraLength += 8;
				}
				else
				{
					this.S((int)uncompressedSize);
				}

				long headerOffset = entry.tY();
				if (headerOffset > ZipConstants.g)
				{
					EnsureZip64(entry);
					extraLength += 8;
				}
				// Four bytes of extra id and length are added when any value needs zip64. Example:
				// both sizes over g, offset not gives 8 + 8 + 4 = 20, written with length 16.
				if (extraLength > 0)
				{
					extraLength += 4;
				}
				byte[] nameBytes = EncodeName(entry.a());
				x(nameBytes.Length);
				byte[] data = entry.EZ();
				x(data.Length + extraLength);
				byte[] comment = EncodeName(entry.tU());
				x(comment.Length);
				x(0);
				x(entry.tg() ? 1 : 0);

				// A name ending in "/" requires attribute bit 0x10, or an IOException is thrown.
				if (entry.a().EndsWith("/") && ((entry.ta() & 0x10) == 0))
				{
					throw new System.IO.IOException("Mismatch in directory attribute.");
				}

				S(entry.ta());
				if (headerOffset > ZipConstants.g)
				{
					S(-1);
				}
				else
				{
					S((int)headerOffset);
				}
				base.w.Write(nameBytes, 0, nameBytes.Length);
				if (extraLength > 0)
				{
					x(1);
					x(extraLength - 4);
					if (uncompressedSize > ZipConstants.g)
					{
						this.H(uncompressedSize);
					}
					if (compressedSize > ZipConstants.g)
					{
						this.H(compressedSize);
					}
					if (headerOffset > ZipConstants.g)
					{
						this.H(headerOffset);
					}
				}
				base.w.Write(data, 0, data.Length);
				base.w.Write(comment, 0, comment.Length);
				// Totals the directory length for the end records: 46 fixed bytes plus name, zip64
				// extra, extra data and comment.
				size += 46 + nameBytes.Length + extraLength + data.Length + comment.Length;
			}
			if (zip64Enabled)
			{
				WriteZip64EndRecord(entries.v(), size);
			}
			S(101010256);
			x(0);
			x(0);
			// From 65534 entries on, -1 is written, truncating to 0xFFFF; 70000 entries give
			// 0xFFFF.
			int EntryCount = entries.v() >= 65534 ? -1 : entries.v();
			x((int)(short)EntryCount);
			x((int)(short)EntryCount);

			S(size);
			int offset = archiveOffset > ZipConstants.B ? -1 : (int)archiveOffset;
			S(offset);

			x(archiveCommentBytes.Length);
			base.w.Write(archiveCommentBytes, 0, archiveCommentBytes.Length);

			base.w.Flush();

			entries = null;
		}

		public override void Finish()
		{
			try
			{
				WriteCentralDirectory();
			}
			finally
			{
				base.w.Close();
			}
		}

	}

	/// <summary>
	/// Marks are name and position lists; SeekToMark searches from the newest, so a name reused by
	/// each entry resolves to its latest mark, and it saves the current position for RewindToMark.
	/// </summary>
	internal sealed class ZipMarkedStream : ZipDataSink
	{

		private RawOutputStream stream = null;
		bool closeStream = false;

		public void SetLeaveOpen(bool value)
		{
			closeStream = value;
		}

		internal long markPosition = 0;
		internal CallbackList markNames = new CallbackList();
		internal CallbackList markPositions = new CallbackList();
		public ZipMarkedStream(RawOutputStream output)
		{
			stream = output;
		}

		public void Write(byte[] b, int off, int len)
		{
			stream.D(b, off, len);
		}

		public void WriteByte(int b)
		{
			stream.I(b);
		}
		public void Flush()
		{
		}
		public void Close()
		{
			// c runs only when closeStream is set, and even if Q throws.
			try
			{
				stream.Q(stream.w());
			}
			finally
			{
				if (closeStream)
				{
					stream.c();
				}
			}
		}

		public void AddMark(string name)
		{
			markNames.Add(name);
			markPositions.Add(stream.w());
		}

		public bool SeekToMark(string name)
		{
			markPosition = stream.w();
			for (int d = markNames.v() - 1; d >= 0; d--)
			{
				if (((string)markNames.D(d)).Equals(name))
				{
					stream.B((long)markPositions.D(d));
					return true;
				}
			}
			return false;
		}

		public void RewindToMark() /* Seek back */
		{
			stream.B(markPosition);
		}
		/// <summary>
		/// Returns false, so GetGeneralPurposeFlags leaves bit 8 clear for this sink.
		/// </summary>
		public bool CanSeek()
		{
			bool canSeek = false;

			return (canSeek);
		}
	}

	/// <summary>
	/// Same facade as ZipWriter, but over a ContentStream through a ZipBufferedStream that can also
	/// copy bytes to an IEntryDataSink.
	/// </summary>
	internal sealed class ZipStreamWriter : ContentStream, IZipArchiveWriter
	{
		protected internal ZipWriterCore writer;
		public void SetZip64Enabled(bool enabled)
		{
			this.writer.SetZip64Enabled(enabled);
		}

		public ZipStreamWriter() { }
		public ZipStreamWriter(ContentStream output, IZipHost host,
			   string filenameEncoding, IEntryDataSink dataSink)
		{
			writer = new ZipWriterCore(new ZipBufferedStream(output, dataSink), host, filenameEncoding);
		}

		public void PutNextEntry(ZipEntry entry)
		{
			writer.PutNextEntry(entry);
		}

		public void CloseEntry()
		{
			writer.CloseEntry();
		}

		public override void Write(byte[] buffer, int off, int i)
		{
			writer.Write(buffer, off, i);
		}

		public override void WriteByte(int i)
		{
			byte[] buffer = new byte[1];
			buffer[0] = (byte)i;
			Write(buffer, 0, 1);
		}
		public void WriteCentralDirectory()
		{
			writer.WriteCentralDirectory();
		}
		public override void Finish()
		{
			writer.Finish();
		}
		public void SetComment(string text)
		{
			writer.SetComment(text);
		}

		public void SetArchiveOffset(long offset)
		{
			this.writer.SetArchiveOffset(offset);
		}

		public void SetCompressionLevel(int level)
		{
			this.writer.T(level);
		}
		public void SetOutputLeaveOpen(bool leaveOpen)
		{
			((ZipWriterBase)this.writer).w.SetLeaveOpen(leaveOpen);
		}
	}
	/// <summary>
	/// WriteByte collects bytes in a 1000-byte buffer, and every Write empties it first, so byte
	/// order is kept; Write(null, 0, 0) therefore acts as a flush. Each flushed block goes to both
	/// the stream and the sink when present.
	/// </summary>
	internal sealed class ZipBufferedStream : ZipDataSink
	{
		private ContentStream stream = null;
		private IEntryDataSink sink = null;
		public void SetLeaveOpen(bool b)
		{
			closeStream = b;
		}
		private bool closeStream = false;
		internal CallbackList markNames = new CallbackList();
		internal CallbackList markPositions = new CallbackList();
		internal long markPosition = 0;
		internal byte[] buffer = new byte[1000];
		internal int bufferLength = 0;

		public ZipBufferedStream(ContentStream a, IEntryDataSink j)
		{
			this.stream = a;
			this.sink = j;
		}

		public void Write(byte[] data, int off, int len)
		{
			if (bufferLength != 0)
			{
				if (this.stream != null)
				{
					this.stream.Write(buffer, 0, bufferLength);
				}
				if (this.sink != null)
				{
					this.sink.ProcessData(buffer, 0, bufferLength);
				}
				bufferLength = 0;
			}

			if (len != 0)
			{

				if (this.stream != null)
				{
					this.stream.Write(data, off, len);
				}
				if (this.sink != null)
				{
					this.sink.ProcessData(data, off, len);
				}
			}
		}

		public void WriteByte(int value)
		{
			if (bufferLength == buffer.Length)
			{
				if (this.stream != null)
				{
					this.stream.Write(buffer, 0, buffer.Length);
				}
				if (this.sink != null)
				{
					this.sink.ProcessData(buffer, 0, buffer.Length);
				}
				bufferLength = 0;
			}
			buffer[bufferLength++] = (byte)value;
		}

		public void Flush()
		{
			this.Write(null, 0, 0);
			if (this.stream != null)
			{
				this.stream.dm();
			}
		}

		public void Close()
		{
			this.Write(null, 0, 0);
			if (this.stream != null)
			{
				if (closeStream)
				{
					this.stream.Finish();
				}
			}
		}

		public void AddMark(string name)
		{
			// Marks are recorded only without a sink; the buffer is emptied first so the position
			// matches the bytes already written.
			if (this.stream != null && this.sink == null)
			{
				this.Write(null, 0, 0);
				markNames.Add(name);
				markPositions.Add(stream.caj.Position);
			}
		}

		public bool SeekToMark(string name)
		{
			if (this.sink == null && this.stream != null && this.stream.caj.CanSeek)
			{
				this.Write(null, 0, 0);
				markPosition = this.stream.caj.Position;
				for (int d = markNames.v() - 1; d >= 0; d--)
				{
					if (((string)markNames.D(d)).Equals(name))
					{
						this.stream.caj.Seek((long)markPositions.D(d), SeekOrigin.Begin);
						return true;
					}
				}
			}

			return false;
		}

		public void RewindToMark()
		{
			if (this.sink == null && this.stream != null && this.stream.caj.CanSeek)
			{
				this.Write(null, 0, 0);
				this.stream.caj.Seek(markPosition, SeekOrigin.Begin);
			}
		}
		/// <summary>
		/// Returns true when there is a sink, no stream, or caj cannot seek; GetGeneralPurposeFlags
		/// sets bit 8 on true.
		/// </summary>
		public bool CanSeek()
		{
			if (this.sink != null || this.stream == null || !this.stream.caj.CanSeek)
			{
				return true;
			}
			return false;
		}
	}
}

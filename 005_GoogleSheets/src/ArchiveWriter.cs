/*
 * Writes archives from the entries in c and reads entries back from an existing archive. bQ builds
 * an EntryWriter and calls WriteEntry for each selected index, which collects the entry's settings
 * and password and passes them to BuildEntryHeader to write a header and then the data. bS creates
 * an ArchiveSaver, LoadEntries rebuilds c from its headers, and DD then handles one entry of that
 * saver at a time. Password, compression and format settings are fields read for every entry, so
 * they must be set before bQ runs. When CloseArchiveAfterCompress is false, writeState keeps
 * ActiveWriter open so a later bQ appends to the same output.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace GoogleSheets
{
	internal class ArchiveWriter : ZipComponentBase, IArchiveCallback
	{
		/// <summary>
		/// Assigned by bS and used by Dw, br, bG and DD without a null check, so those need bS to
		/// have run first; only FlushSaver and bw tolerate null.
		/// </summary>
		protected internal ArchiveSaver Saver;

		/// <summary>
		/// Forwards the chunk to t along with chd and the running byte total N.
		/// </summary>
		public void WriteBuffer(byte[] buffer, int offset, int count)
		{
			t(buffer, count, chd, N);
		}

		/// <summary>
		/// Used only when bQ opens a new writer, where it is the first value passed to WriteInt64.
		/// </summary>
		public void SetStartingOffset(long offset)
		{
			startingOffset = offset;
		}

		public long GetStartingOffset()
		{
			return startingOffset;
		}

		/// <summary>
		/// A null value is stored as an empty string, and the password is then pushed to each entry
		/// already in c. A non-empty archive password also overrides each entry's own password, key
		/// and algorithm choices in BuildEntryHeader.
		/// </summary>
		public virtual void ApplyPassword(string value)
		{
			password = value == null ? "" : value;
			for (int index = 0; index < c.R(); index++)
			{
				((ArchiveEntry)c.s(index)).yd(password);
			}
		}

		public bool GetCloseArchiveAfterCompress()
		{
			return closeArchiveAfterCompress;
		}

		public void SetCloseArchiveAfterCompress(bool value)
		{
			closeArchiveAfterCompress = value;
		}

		public int GetCompressionMethod()
		{
			return compressionMethod;
		}

		public void SetCompressionMethod(int value)
		{
			compressionMethod = value;
		}

		public int GetSubAllocSize()
		{
			return subAllocSize;
		}

		public void SetSubAllocSize(int value)
		{
			subAllocSize = value;
		}

		public int GetMaximumModelOrder()
		{
			return maximumModelOrder;
		}

		public void SetMaximumModelOrder(int value)
		{
			maximumModelOrder = value;
		}

		/// <summary>
		/// Null becomes empty; bQ writes this text with WriteText before any entry.
		/// </summary>
		public void SetArchiveComment(string value)
		{
			if (value == null)
			{
				value = "";
			}
			ArchiveComment = value;
		}

		public ObjectList GetEntries()
		{
			return c;
		}

		/// <summary>
		/// LoadEntries calls this once per header so that each new element's index matches the
		/// saver's header index.
		/// </summary>
		protected internal override void bM()
		{
			c.Add(new FileSettings());
		}

		/// <summary>
		/// An empty password gives an empty array; otherwise ByteConverter.BV converts it when Y is
		/// empty, and iR converts it using Y when Y is set.
		/// </summary>
		private byte[] GetPasswordBytes(string value)
		{
			if (value.Equals(""))
			{
				return new byte[0];
			}
			if (((ArchiveOptionsBase)this).Y.Equals(""))
			{
				return ByteConverter.BV(value);
			}
			return ByteConverter.iR(value, ((ArchiveOptionsBase)this).Y);
		}

		/// <summary>
		/// Second source that bS tries, after e; Db resets it to null, so bS then falls back to chd
		/// unless e is set.
		/// </summary>
		private byte[] archiveData = null;
		protected internal string ArchiveComment = "";
		internal bool MarkAsText = false;

		public void SetMarkAsText(bool value)
		{
			MarkAsText = value;
		}

		public bool GetMarkAsText()
		{
			return MarkAsText;
		}

		/// <summary>
		/// With a non-empty password, bQ reaches its code 106 path when writing to a stream (k or s
		/// set) unless this is true.
		/// </summary>
		internal bool StreamingEncryption = false;

		public void SetStreamingEncryption(bool value)
		{
			StreamingEncryption = value;
		}

		public bool GetStreamingEncryption()
		{
			return StreamingEncryption;
		}

		/// <summary>
		/// Only used by BuildEntryHeader when the archive-wide password is non-empty; otherwise
		/// each entry's own flag applies.
		/// </summary>
		internal bool AesGenerateUniqueKeys = false;

		public void SetAesUniqueKeysForEntries(bool value)
		{
			AesGenerateUniqueKeys = value;
			for (int index = 0; index < c.R(); index++)
			{
				((ArchiveEntry)c.s(index)).L(value);
			}
		}

		public bool GetAesGenerateUniqueKeys()
		{
			return AesGenerateUniqueKeys;
		}

		/// <summary>
		/// Passed to each ArchiveSaver that bS creates.
		/// </summary>
		private bool ignoreVersion = false;
		/// <summary>
		/// When true and the chosen encryption algorithm is 0, header.q(true) is used instead of a
		/// CRC pre-pass through ComputeCrc.
		/// </summary>
		private bool useFileModifiedByte = false;
		/// <summary>
		/// Only read and written through DV.
		/// </summary>
		private bool inheritPermissions = false;

		public override void Db(string value)
		{
			base.Db(value);
			archiveData = null;
		}

		private string password = "";
		/// <summary>
		/// With an archive-wide password this replaces each entry's algorithm, so the value 0 sends
		/// every entry down the CRC or modified-byte path.
		/// </summary>
		private int defaultEncryptionAlgorithm = 0;
		private long startingOffset = 0L;
		/// <summary>
		/// 0, 1 and 2 pick both the compressor in CreateCompressor and the header value in
		/// BuildEntryHeader; any other value gets StoreCompressor and no header.C call when the
		/// level is nonzero.
		/// </summary>
		private int compressionMethod = 0;
		private int subAllocSize = 64;
		private int maximumModelOrder = 16;
		/// <summary>
		/// Passed to Bzip2Compressor for compressionMethod 2; set only through DV.
		/// </summary>
		private int blockSize = 9;
		private bool closeArchiveAfterCompress = true;

		protected internal override string DV(OptionReader request)
		{
			// In each branch, when request.s() is true the current value is returned as text;
			// otherwise a value read from request is stored and an empty string is returned. Names
			// not listed here go to base.DV.
			byte[] salt;
			if (request.C("StartingOffset"))
			{
				if (request.s())
				{
					return GetStartingOffset().ToString();
				}
				SetStartingOffset(request.I());
			}
			else if (request.C("markastext"))
			{
				if (request.s())
				{
					return GetMarkAsText().ToString();
				}
				SetMarkAsText(request.m());
			}
			else if (request.C("writetoprogressevent"))
			{
				if (request.s())
				{
					return string.Concat(p());
				}
				A(request.m());
			}
			else if (request.C("enablestreamingencryption"))
			{
				if (request.s())
				{
					return GetStreamingEncryption().ToString();
				}
				SetStreamingEncryption(request.m());
			}
			else if (request.C("aesgenerateuniquekeys"))
			{
				if (request.s())
				{
					return GetAesGenerateUniqueKeys().ToString();
				}
				SetAesUniqueKeysForEntries(request.m());
			}
			else if (request.C("ignoreversion"))
			{
				if (request.s())
				{
					return ignoreVersion.ToString();
				}
				ignoreVersion = request.m();
			}
			else if (request.C("Files.CompressionLevel"))
			{
				// These per-file options index c with request.F(); the read paths check it against
				// c.R().
				if (request.s() && request.F() < c.R())
				{
					return string.Concat(((FileSettings)c.s(request.F())).p());
				}
				((FileSettings)c.s(request.F())).O(request.R());
			}
			else if (request.C("Files.Salt"))
			{
				if (request.s() && request.F() < c.R())
				{
					salt = ((FileSettings)c.s(request.F())).RR();
					return ByteConverter.BP(ByteConverter.W(8, salt));
				}
				salt = ByteConverter.C(8, ByteConverter.Bw(request.E()));
				((FileSettings)c.s(request.F())).yT(salt);
			}
			else if (request.C("UseFileModifiedByte"))
			{
				if (request.s())
				{
					return useFileModifiedByte.ToString();
				}
				useFileModifiedByte = request.m();
			}
			else if (request.C("InheritPermissions"))
			{
				if (request.s())
				{
					return inheritPermissions.ToString();
				}
				inheritPermissions = request.m();
			}
			else if (request.C("CompressionMethod"))
			{
				if (request.s())
				{
					return GetCompressionMethod().ToString();
				}
				SetCompressionMethod(request.R());
			}
			else if (request.C("SubAllocSize"))
			{
				if (request.s())
				{
					return GetSubAllocSize().ToString();
				}
				SetSubAllocSize(request.R());
			}
			else if (request.C("MaximumModelOrder"))
			{
				if (request.s())
				{
					return GetMaximumModelOrder().ToString();
				}
				SetMaximumModelOrder(request.R());
			}
			else if (request.C("BlockSize"))
			{
				if (request.s())
				{
					return blockSize.ToString();
				}
				blockSize = request.R();
			}
			else if (request.C("CloseArchiveAfterCompress"))
			{
				if (request.s())
				{
					return GetCloseArchiveAfterCompress().ToString();
				}
				SetCloseArchiveAfterCompress(request.m());
			}
			else if (request.C("Files.FileHash"))
			{
				// Read-only: a set request for this name changes nothing and returns an empty
				// string.
				if (request.s() && request.F() < c.R())
				{
					return ((FileSettings)c.s(request.F())).Rg();
				}
			}
			else if (request.C("forceZip64Format"))
			{
				if (request.s())
				{
					return forceZip64Format.ToString();
				}
				forceZip64Format = request.m();
			}
			else if (request.C("usePlatformCompressionApi"))
			{
				if (request.s())
				{
					return usePlatformCompressionApi.ToString();
				}
				usePlatformCompressionApi = request.m();
			}
			else
			{
				return base.DV(request);
			}
			return "";
		}

		public ArchiveWriter(object callback, object owner): base(owner)
		{
			// Any other callback type leaves cgz unset here, and RequestPassword then does
			// nothing.
			if (callback is PasswordCallback)
			{
				cgz = (PasswordCallback) callback;
			}
		}

		/// <summary>
		/// Reads the whole input once to get a CRC, which encryption algorithm 0 needs before any
		/// data is written. A path is opened and closed here. A stream is read to its end and lZ
		/// then gets the negated total, for example -5000 after 5000 bytes; ChecksumException 106
		/// follows when lk() is false.
		/// </summary>
		private long ComputeCrc(string path, ArchiveStream stream)
		{
			byte[] buffer = new byte[ArchiveOptionsBase.cgy];
			int read;
			Crc32Calculator crc = new Crc32Calculator();
			if (stream == null)
			{
				FileReader reader = new FileReader(path);
				while ((read = reader.xf(buffer, 0, ArchiveOptionsBase.cgy)) != -1)
				{
					crc.xQ(buffer, 0, read);
				}
				reader.lS();
			}
			else
			{
				long total = 0;
				while ((read = stream.xf(buffer, 0, ArchiveOptionsBase.cgy)) != -1)
				{
					total += read;
					crc.xQ(buffer, 0, read);
				}
				stream.lZ(-total);
				if (!stream.lk())
				{
					throw new ChecksumException(106, "The input stream does not support seeking. Please use a stream that supports seeking.");
				}
			}
			return crc.bl();
		}

		public EntryHeader BuildEntryHeader(string name, string path, int attributes, string comment, ArchiveStream stream, long modified, EntryWriter writer, int encryptionAlgorithm, string entryPassword, bool uniqueKeys, int compressionLevel, bool fromFile, byte[] salt)
		{
			// Only these writer types get a progress call for each chunk, made through t with a
			// null buffer.
			bool reportsProgress = (writer is ZipStreamWriter) || (writer is ChainedWriter);
			EntryHeader header = new EntryHeader(name);
			HashAlgorithm hash;
			byte[] buffer;
			int read;
			byte[] hashOutput;
			// The file's own time is used only when there is no stream and fromFile is true;
			// otherwise the caller's modified value is used.
			if (stream == null && fromFile)
			{
				header.tR(new FilePath(path).t());
			}
			else
			{
				header.tR(modified);
			}
			header.tC(attributes);
			header.tF(comment);
			header.tI(GetMarkAsText());
			// A directory, found through O(path) or bit 16 of the DOS-style attribute word, gets a
			// header with zero sizes, and no data is read or written for it.
			if (O(path) || (attributes & 16) == 16)
			{
				header.C(0);
				header.tE(10);
				header.X(0L);
				header.R(0L);
				writer.WriteRecord(header);
			}
			else
			{
				// A negative level means "use G". Level 0 skips compressionMethod and sets the
				// same two values as the directory case.
				if (compressionLevel < 0)
				{
					compressionLevel = G;
				}
				header.I(compressionLevel);
				if (compressionLevel == 0)
				{
					header.C(0);
					header.tE(10);
				}
				else
				{
					// Only method 0 passes the level on through WriteCount; methods 1 and 2 set
					// only the header values 98 and 12.
					switch (compressionMethod)
					{
					case 0:
						header.C(8);
						writer.WriteCount(compressionLevel);
						break;
					case 1:
						header.C(98);
						break;
					case 2:
						header.C(12);
						break;
					}
				}
				// Encryption applies when either password is non-empty, and a non-empty archive
				// password wins. Example: with password "" and entryPassword "x", the header gets
				// "x", the entry's uniqueKeys and its encryptionAlgorithm.
				if (!(password.Equals("") && entryPassword.Equals("")))
				{
					header.O(((ArchiveOptionsBase)this).Y);
					header.z(password.Equals("") ? entryPassword : password);
					header.L(true);
					header.m(password.Equals("") ? uniqueKeys : AesGenerateUniqueKeys);
					header.d(salt);
					encryptionAlgorithm = password.Equals("") ? encryptionAlgorithm : defaultEncryptionAlgorithm;
					// Algorithm 0 needs either the modified-byte flag or a CRC, and the CRC costs
					// one extra full read of the input.
					if (encryptionAlgorithm == 0)
					{
						if (useFileModifiedByte)
						{
							header.q(true);
						}
						else
						{
							header.E(ComputeCrc(path, stream));
						}
					}
					else
					{
						header.A(encryptionAlgorithm);
					}
				}
				// An oversize stream or file, or forceZip64Format, sets the same header flag
				// before the header is written.
				if (stream != null && stream.t.Length > ArchiveLimits.D)
				{
					header.t(true);
				}
				else if (new FilePath(path).L() > ArchiveLimits.D)
				{
					header.t(true);
				}
				if (forceZip64Format)
				{
					header.t(true);
				}
				// The header goes out before the data, and the hash is attached to header only
				// after the data loop finishes.
				writer.WriteRecord(header);
				if (stream == null && fromFile)
				{
					stream = new FileReader(path);
				}
				if (stream != null)
				{
					hash = null;
					// A hash is built only when ByteConverter.BX(K()) is false; an unknown
					// algorithm name becomes ChecksumException 300.
					if (!ByteConverter.BX(K()))
					{
						try
						{
							hash = HashFactory.s(K());
						}
						catch (CryptographicException)
						{
							throw new ChecksumException(300, "Not supported hash algorithm:" + K());
						}
					}
					buffer = new byte[ArchiveOptionsBase.cgy];
					try
					{
						hashOutput = new byte[ArchiveOptionsBase.cgy];
						// The loop ends at end of input or as soon as cgt is set; each chunk is
						// added to N, hashed, and then written.
						while ((read = stream.xf(buffer, 0, ArchiveOptionsBase.cgy)) != -1 && !cgt)
						{
							N += read;
							if (reportsProgress)
							{
								t((byte[]) null, 0, chd, N);
							}
							if (read > 0 && hash != null)
							{
								try
								{
									hash.TransformBlock(buffer, 0, read, hashOutput, 0);
								}
								catch (CryptographicException ex)
								{
									throw new ChecksumException(301, "Error computing hash:" + ChecksumException.h(ex));
								}
							}
							writer.Write(buffer, 0, read);
							DN(0);
						}
						if (hash != null)
						{
							try
							{
								// Finishing with an empty block is needed before
								// HashAlgorithm.Hash can be read.
								hash.TransformFinalBlock(EmptyBytes.bzn, 0, 0);
							}
							catch (CryptographicException ex)
							{
								throw new ChecksumException(301, "Error computing hash:" + ChecksumException.h(ex));
							}
							header.F(hash.Hash);
						}
					}
					finally
					{
						// The stream is closed here, even when the caller supplied it and even
						// when an error occurs.
						stream.lS();
					}
				}
				// On cancellation no flush happens and null is returned, so WriteEntry leaves the
				// entry unchanged.
				if (cgt)
				{
					return null;
				}
				writer.Flush();
			}
			return header;
		}

		protected internal virtual void WriteEntry(int index, EntryWriter writer)
		{
			// n gives the first skip decision, and h receives the one-element array so it can
			// change it.
			bool[] skip = new bool[1];
			skip[0] = n(((ArchiveEntry)c.I(index)).C(), index);
			h(index, skip);
			if (skip[0])
			{
				return;
			}
			// For an entry without a stream whose path O accepts, attributes are read from the
			// file through v and stored before g() reads them.
			if (((ArchiveEntry)c.I(index)).Rh() == null && O(((ArchiveEntry)c.I(index)).C()))
			{
				int fileAttributes = v(new FilePath(((ArchiveEntry)c.I(index)).C()), true);
				((ArchiveEntry)c.I(index)).F(fileAttributes);
			}
			int attributes = ((ArchiveEntry)c.I(index)).g();
			string entryPassword = ((ArchiveEntry)c.I(index)).Rm();
			if (entryPassword == null)
			{
				entryPassword = "";
			}
			// RequestPassword may replace element 0, and the replacement is used for this entry
			// only.
			string[] passwordHolder = new string[1];
			passwordHolder[0] = entryPassword;
			RequestPassword(index, passwordHolder);
			if (!entryPassword.Equals(passwordHolder[0]))
			{
				entryPassword = passwordHolder[0];
			}
			EntryHeader header = BuildEntryHeader(((ArchiveEntry)c.I(index)).u(), ((ArchiveEntry)c.I(index)).C(), attributes, ((ArchiveEntry)c.I(index)).h(), ((ArchiveEntry)c.I(index)).Rh(), TimeConverter.ToEpochMillis(((ArchiveEntry)c.I(index)).F()), writer, ((ArchiveEntry)c.I(index)).A(), entryPassword, ((ArchiveEntry)c.s(index)).R(), ((ArchiveEntry)c.s(index)).p(), ((ArchiveEntry)c.s(index)).m(), ((ArchiveEntry)c.s(index)).RR());
			// Header results are copied back into the entry and C(index) is called only when the
			// write was not cancelled.
			if (!cgt)
			{
				((ArchiveEntry)c.s(index)).m(header.j());
				((ArchiveEntry)c.I(index)).C(header.C());
				((ArchiveEntry)c.I(index)).yy(header.R());
				((ArchiveEntry)c.I(index)).d(true);
				((ArchiveEntry)c.I(index)).yx(header.q());
				C(index);
			}
		}

		public void SetSourceStream(ArchiveStream stream)
		{
			// bS tries e first, before archiveData and chd.
			e = stream;
		}

		/// <summary>
		/// Method 1 uses the model order and sub-allocation size, method 2 uses blockSize, and 0 or
		/// any other value uses StoreCompressor.
		/// </summary>
		public Compressor CreateCompressor()
		{
			switch (compressionMethod)
			{
			case 0:
				return new StoreCompressor();
			case 1:
				return new DeflateCompressor(GetMaximumModelOrder(), GetSubAllocSize());
			case 2:
				return new Bzip2Compressor(blockSize);
			default:
				return new StoreCompressor();
			}
		}

		private static int stateIdle = 0, stateOpen = 1;
		/// <summary>
		/// stateOpen means ActiveWriter survives between bQ calls; bJ and any error in bQ return it
		/// to stateIdle.
		/// </summary>
		private int writeState = stateIdle;
		private bool forceZip64Format = false;
		/// <summary>
		/// Set by LoadEntries and cleared by bJ.
		/// </summary>
		private bool loadedFromArchive = false;
		private bool usePlatformCompressionApi = false;
		internal EntryWriter ActiveWriter = null;

		public override void bQ()
		{
			try
			{
				// Only a fresh start builds a writer; in stateOpen, d() is called and the existing
				// ActiveWriter is reused.
				if (writeState == stateIdle)
				{
					if (!bk())
					{
						return;
					}
					// l is 2 while writing; ManifestArchiveWriter.SetManifestText checks for this
					// value, and every exit path of bQ resets l to 0.
					l = 2;
					FilePath archivePath = !chd.Equals("") ? new FilePath(chd) : null;
					Compressor compressor = CreateCompressor();
					// With s set, the writer wraps s and gets this as callback only when k is
					// true. With k and no s, it wraps chd through StreamAdapter, or a null stream
					// when chd is empty. Otherwise ZipStreamWriter opens chd with mode "rw".
					if (k && ((ArchiveOptionsBase)this).s != null)
					{
						ActiveWriter = new StreamArchiveWriter(((ArchiveOptionsBase)this).s, compressor, ((ArchiveOptionsBase)this).Y, this);
					}
					else if (((ArchiveOptionsBase)this).s != null)
					{
						ActiveWriter = new StreamArchiveWriter(((ArchiveOptionsBase)this).s, compressor, ((ArchiveOptionsBase)this).Y, (IArchiveCallback) null);
					}
					else if (k && archivePath == null)
					{
						ActiveWriter = new StreamArchiveWriter((ArchiveStream) null, compressor, ((ArchiveOptionsBase)this).Y, this);
					}
					else if (k)
					{
						ActiveWriter = new StreamArchiveWriter(new StreamAdapter(archivePath), compressor, ((ArchiveOptionsBase)this).Y, this);
					}
					else
					{
						ActiveWriter = new ZipStreamWriter(new FileStreamOpener(archivePath, "rw"), compressor, ((ArchiveOptionsBase)this).Y);
					}
					// These archive-level values are set before any entry is written.
					ActiveWriter.WriteInt64(GetStartingOffset());
					ActiveWriter.SetSecondFlag(true);
					ActiveWriter.WriteText(ArchiveComment);
					if (V > ArchiveLimits.D || forceZip64Format)
					{
						ActiveWriter.SetFirstFlag(true);
					}
					// The first flag is also set when c.R() is 65534 or more.
					if (c.R() >= 65534)
					{
						ActiveWriter.SetFirstFlag(true);
					}
					if (!password.Equals("") && (k || ((ArchiveOptionsBase)this).s != null) && !StreamingEncryption)
					{
						q(106, "Streaming not supported while encrypting zip files.");
					}
					if (!GetCloseArchiveAfterCompress())
					{
						writeState = stateOpen;
					}
				}
				else
				{
					d();
				}
				// Only indices with Q true are written, and none after cgt is set.
				for (int index = 0; index < c.R(); index++)
				{
					if (Q[index] && !cgt)
					{
						WriteEntry(index, ActiveWriter);
					}
				}
				if (GetCloseArchiveAfterCompress())
				{
					if (!cgt)
					{
						ActiveWriter.Close();
					}
					// Finish is skipped for a caller-supplied s unless b is true.
					if (((ArchiveOptionsBase)this).s == null || b)
					{
						ActiveWriter.Finish();
					}
					ActiveWriter = null;
					writeState = stateIdle;
				}
			}
			catch (Exception ex)
			{
				// The error path resets state and attempts Finish, ignoring any failure there. An
				// IOException goes to t, and a ChecksumException is rethrown unchanged. Any other
				// exception becomes code 700, for example "Unknown exception type
				// (InvalidOperationException): ...".
				writeState = stateIdle;
				try
				{
					if ((((ArchiveOptionsBase)this).s == null || b) && ActiveWriter != null)
					{
						ActiveWriter.Finish();
					}
				}
				catch (Exception)
				{
				}
				l = 0;
				if (ex is IOException)
				{
					t(ex);
				}
				else
				{
					if (ex is ChecksumException)
					{
						throw (ChecksumException) ex;
					}
					string typeName = ex.GetType().Name;
					string message = "Unknown exception type (" + typeName + "): " + ChecksumException.h(ex);
					throw new ChecksumException(700, message);
				}
			}
			l = 0;
			// After cancellation, y() is tried on chd with errors ignored, and bJ then returns
			// password, comment and the other options to their defaults.
			if (cgt)
			{
				try
				{
					new FilePath(chd).y();
				}
				catch (Exception)
				{
				}
				bJ();
			}
		}

		private void LoadEntries(ArchiveSaver saver)
		{
			// c is rebuilt from scratch, one element per saver header in saver order.
			c.Clear();
			for (int index = 0; index < saver.cyh; index++)
			{
				EntryHeader header = saver.W(index);
				bM();
				((ArchiveEntry)c.I(index)).p(TimeConverter.FromEpochMillis(header.tR()));
				((ArchiveEntry)c.I(index)).v(RU(header.W()).Replace('\u00A0', 'á'));
				((ArchiveEntry)c.I(index)).ya(z(header.W()).Replace('\u00A0', 'á'));
				((ArchiveEntry)c.I(index)).C(header.C());
				((ArchiveEntry)c.I(index)).yy(header.R());
				((ArchiveEntry)c.I(index)).F(header.ti());
				((ArchiveEntry)c.I(index)).E(header.tq());
				((ArchiveEntry)c.I(index)).yd(password);
				((ArchiveEntry)c.I(index)).yU(header.v());
				((ArchiveEntry)c.I(index)).m(header.j());
				((ArchiveEntry)c.I(index)).yJ(header.tt() ? header.tY() : 0);
				((ArchiveEntry)c.I(index)).d(true);
			}
			// The comment and loadedFromArchive are set only after every header has loaded without
			// error.
			ArchiveComment = saver.c;
			loadedFromArchive = true;
		}

		public override void bS()
		{
			// u() reports a busy component through code 125; l is set to 1 while loading.
			if (u())
			{
				q(125, "Component is busy.");
			}
			l = 1;
			try
			{
				// Any previous saver is flushed through m before it is replaced.
				if (Saver != null)
				{
					FlushSaver();
				}
				if (e != null)
				{
					// Source priority is e, then non-empty archiveData, then the chd path; an
					// empty chd reaches code 119.
					Saver = new ArchiveSaver(e, ((ArchiveOptionsBase)this).Y, cgz, ignoreVersion);
				}
				else if (archiveData != null && archiveData.Length != 0)
				{
					Saver = new ArchiveSaver(archiveData, ((ArchiveOptionsBase)this).Y, cgz, ignoreVersion);
				}
				else
				{
					if (chd.Equals(""))
					{
						q(119, "A valid archive filename must be specified.");
					}
					Saver = new ArchiveSaver(chd, ((ArchiveOptionsBase)this).Y, cgz, ignoreVersion);
				}
				Saver.A(usePlatformCompressionApi);
				LoadEntries(Saver);
				Saver.h();
			}
			catch (Exception ex)
			{
				// On failure c is left empty before W() and t(ex) run.
				c.Clear();
				W();
				t(ex);
			}
		}

		protected internal override void Dw(int index)
		{
			// Only a non-empty entry password is converted and handed to the saver.
			string entryPassword = ((ArchiveEntry)c.s(index)).Rm();
			if (!entryPassword.Equals(""))
			{
				Saver.E(GetPasswordBytes(entryPassword));
			}
		}

		protected internal override void br()
		{
			Saver.R();
		}

		protected internal override void bG()
		{
			Saver.h();
		}

		protected internal void FlushSaver()
		{
			if (Saver != null)
			{
				Saver.m();
			}
		}

		protected internal override void DD(int index)
		{
			try
			{
				EntryHeader header = Saver.W(index);
				// For a directory entry (bit 16), a directory under Y is created only when cgw is
				// set and the entry's C() is non-empty; failure gives code 113.
				if ((header.ti() & 16) != 0)
				{
					if (((ArchiveEntry)c.I(index)).C().Length > 0 && cgw)
					{
						string directory = Y + ((ArchiveEntry)c.I(index)).C();
						if (!new FilePath(directory).K())
						{
							if (!new FilePath(directory).h())
							{
								q(113, "Failed to create necessary directories.");
							}
						}
					}
				}
				else
				{
					// File attributes are applied only after o reports success, with no
					// cancellation, cgw set and a non-empty C().
					bool extracted = o(((ArchiveEntry)c.I(index)).C(), ((ArchiveEntry)c.I(index)).u(), Saver.q(index), Saver.W(index).tR(), index);
					if (extracted && !cgt && cgw && !((ArchiveEntry)c.I(index)).C().Equals(""))
					{
						n(new FilePath(Y + ((ArchiveEntry)c.I(index)).C()), ((ArchiveEntry)c.I(index)).g());
					}
				}
			}
			catch (IOException ex)
			{
				t((Exception) ex);
			}
			catch (ChecksumException ex)
			{
				// Only code 105 is handled. The callback is asked for a password; an empty answer
				// rethrows, otherwise the password is stored, passed to the saver through Dw, and
				// DD is tried again for the same index.
				if (ex.h() != 105)
				{
					throw;
				}
				string[] passwordHolder = new string[1];
				passwordHolder[0] = "";
				RequestPassword(index, passwordHolder);
				if (passwordHolder[0].Length == 0)
				{
					throw;
				}
				((ArchiveEntry)c.s(index)).yd(passwordHolder[0]);
				Dw(index);
				DD(index);
			}
		}

		protected internal override void bw()
		{
			if (Saver != null)
			{
				FlushSaver();
			}
		}

		public override void bJ()
		{
			base.bJ();
			// ApplyPassword("") also clears the password of every current entry.
			ApplyPassword("");
			SetArchiveComment("");
			SetMarkAsText(false);
			startingOffset = 0;
			loadedFromArchive = false;
			usePlatformCompressionApi = false;
			forceZip64Format = false;
			writeState = stateIdle;
		}

		/// <summary>
		/// The callback may overwrite element 0; without a PasswordCallback the array is returned
		/// untouched.
		/// </summary>
		public void RequestPassword(int index, string[] passwordHolder)
		{
			if (cgz != null && cgz is PasswordCallback)
			{
				((PasswordCallback) cgz).h(index, passwordHolder);
			}
		}
	}
}

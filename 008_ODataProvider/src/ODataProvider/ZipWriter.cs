/*
 * Builds archives from a list of queued entries and reads them back for extraction. ZipWriterBase
 * keeps archive-wide settings. Its SaveArchive picks an IArchiveWriter and calls WriteEntry for
 * each selected entry, and WriteEntry fills and streams that entry through CreateEntryHeader.
 * OpenArchive builds an ArchiveReader, LoadEntries copies its headers into the same entry list
 * cmk, and the extraction hooks then use that reader. The state field lets a writer stay open
 * across SaveArchive calls when CloseArchiveAfterCompress is false. JarWriter puts META-INF/ and
 * META-INF/MANIFEST.MF entries at the front of the list before the base save runs, and writes them
 * itself.
 */
using System;

namespace ODataProvider
{
	/// <summary>
	/// Entry list cmk, the Reader and the Writer are shared by the save and extract paths, so
	/// OpenArchive and SaveArchive both reset or rebuild them.
	/// </summary>
	internal class ZipWriterBase : ComponentBase, IJsonBufferWriter
	{
		/// <summary>
		/// Created by OpenArchive and used by PrepareEntryName, FlushReader, CompleteReader and
		/// ExtractEntry; CloseReader leaves the field set after closing it.
		/// </summary>
		protected internal ArchiveReader Reader;

		public void UpdateHash(byte[] buffer, int offset, int length)
		{
			// Passes the buffer, its length, the archive name f and the running byte count cmh on
			// to b.
			this.b(buffer, length, ((IArchiveComponent)this).f, this.cmh);
		}
		public void SetStartingOffset(long value)
		{
			this.startingOffset = value;
		}
		public long GetStartingOffset()
		{
			long value = this.startingOffset;
			return value;
		}
		public virtual void SetPassword(string value)
		{
			// Null becomes "", and the password is then pushed into every entry already in the
			// list; entries loaded later get it from LoadEntries.
			this.password = value == null ? "" : value;
			int index = 0;
			while (index < this.cmk.F())
			{
				((ZipEntry)this.cmk.vS(index)).CG(this.password);
				index++;
			}
		}

		public bool GetCloseAfterCompress()
		{
			bool value = this.closeAfterCompress;
			return value;
		}
		public void SetCloseAfterCompress(bool value)
		{
			this.closeAfterCompress = value;
		}
		public int GetCompressionMethod()
		{
			int value = this.compressionMethod;
			return value;
		}
		public void SetCompressionMethod(int value)
		{
			this.compressionMethod = value;
		}
		public int GetSubAllocSize()
		{
			int value = this.subAllocSize;
			return value;
		}
		public void SetSubAllocSize(int value)
		{
			this.subAllocSize = value;
		}
		public int GetMaximumModelOrder()
		{
			int value = this.maximumModelOrder;
			return value;
		}
		public void SetMaximumModelOrder(int value)
		{
			this.maximumModelOrder = value;
		}
		public void SetComment(string value)
		{
			bool isNull = value == null;
			if (isNull)
			{
				value = "";
			}
			this.Comment = value;
		}

		public EventQueue GetEntries()
		{
			EventQueue entries = this.cmk;
			return entries;
		}

		protected internal override void AddEntry()
		{
			this.cmk.Add(new ZipEntryData());
		}

		private byte[] GetPasswordBytes(string value)
		{
			byte[] result;
			// An empty password gives a zero-length array; otherwise the bytes come from Xd, or
			// from Qm together with base.s when base.s is non-empty.
			bool hasValue = !value.Equals("");
			if (!hasValue)
			{
				result = new byte[0];
			}
			else
			{
				hasValue = !base.s.Equals("");
				if (!hasValue)
				{
					result = ByteEncoding.Xd(value);
				}
				else
				{
					result = ByteEncoding.Qm(value, base.s);
				}
			}
			return result;
		}

		public void SetMarkAsText(bool value)
		{
			this.MarkAsText = value;
		}
		public bool GetMarkAsText()
		{
			bool value = this.MarkAsText;
			return value;
		}
		public void SetStreamingEncryption(bool value)
		{
			this.StreamingEncryption = value;
		}
		public bool GetStreamingEncryption()
		{
			bool value = this.StreamingEncryption;
			return value;
		}
		public void SetEncryption(bool value)
		{
			this.Encryption = value;
			int index = 0;
			while (index < this.cmk.F())
			{
				((ZipEntry)this.cmk.vS(index)).G(value);
				index++;
			}
		}
		public bool GetEncryption()
		{
			bool value = this.Encryption;
			return value;
		}
		public override void SetArchiveFileName(string value)
		{
			base.SetArchiveFileName(value);
			// OpenArchive reads from archiveBytes ahead of the file name when it is non-empty, so
			// it is cleared here to make a new name take effect.
			this.archiveBytes = null;
		}

		/// <summary>
		/// Each branch tests one setting name; when query.s() holds, the current value is returned
		/// as text, otherwise the new value is stored and the method ends by returning "". Names
		/// not listed here go to the base class.
		/// </summary>
		protected internal override string GetSettingValue(ConfigQuery query)
		{
			byte[] salt;
			if (query.r("StartingOffset"))
			{
				if (query.s())
				{
					return this.GetStartingOffset().ToString();
				}
				this.SetStartingOffset(query.N());
			}
			else if (query.r("markastext"))
			{
				if (query.s())
				{
					return this.GetMarkAsText().ToString();
				}
				this.SetMarkAsText(query.Y());
			}
			else if (query.r("writetoprogressevent"))
			{
				if (query.s())
				{
					return ((IArchiveComponent)this).h().ToString();
				}
				base.u(query.Y());
			}
			else if (query.r("enablestreamingencryption"))
			{
				if (query.s())
				{
					return this.GetStreamingEncryption().ToString();
				}
				this.SetStreamingEncryption(query.Y());
			}
			else if (query.r("aesgenerateuniquekeys"))
			{
				if (query.s())
				{
					return this.GetEncryption().ToString();
				}
				this.SetEncryption(query.Y());
			}
			else if (query.r("ignoreversion"))
			{
				if (query.s())
				{
					return this.ignoreVersion.ToString();
				}
				this.ignoreVersion = query.Y();
			}
			else if (query.r("Files.CompressionLevel"))
			{
				// The Files.* settings use query.r() as the index into the entry list.
				if (query.s() && query.r() < this.cmk.F())
				{
					return ((ZipEntryData)this.cmk.vS(query.r())).W().ToString();
				}
				((ZipEntryData)this.cmk.vS(query.r())).d(query.c());
			}
			else if (query.r("Files.Salt"))
			{
				if (query.s() && query.r() < this.cmk.F())
				{
					salt = ((ZipEntryData)this.cmk.vS(query.r())).na();
					// Salt is read out through ByteEncoding.V(8, ...) and Xb, and written back by
					// converting the text with Xs and then X(8, ...).
					return ByteEncoding.Xb(ByteEncoding.V(8, salt));
				}
				salt = ByteEncoding.X(8, ByteEncoding.Xs(query.i()));
				((ZipEntryData)this.cmk.vS(query.r())).Cb(salt);
			}
			else if (query.r("UseFileModifiedByte"))
			{
				if (query.s())
				{
					return this.useFileModifiedByte.ToString();
				}
				this.useFileModifiedByte = query.Y();
			}
			else if (query.r("InheritPermissions"))
			{
				if (query.s())
				{
					return this.inheritPermissions.ToString();
				}
				this.inheritPermissions = query.Y();
			}
			else if (query.r("CompressionMethod"))
			{
				if (query.s())
				{
					return this.GetCompressionMethod().ToString();
				}
				this.SetCompressionMethod(query.c());
			}
			else if (query.r("SubAllocSize"))
			{
				if (query.s())
				{
					return this.GetSubAllocSize().ToString();
				}
				this.SetSubAllocSize(query.c());
			}
			else if (query.r("MaximumModelOrder"))
			{
				if (query.s())
				{
					return this.GetMaximumModelOrder().ToString();
				}
				this.SetMaximumModelOrder(query.c());
			}
			else if (query.r("BlockSize"))
			{
				if (query.s())
				{
					return this.blockSize.ToString();
				}
				this.blockSize = query.c();
			}
			else if (query.r("CloseArchiveAfterCompress"))
			{
				if (query.s())
				{
					return this.GetCloseAfterCompress().ToString();
				}
				this.SetCloseAfterCompress(query.Y());
			}
			else if (query.r("Files.FileHash"))
			{
				if (query.s() && query.r() < this.cmk.F())
				{
					// Only reading is handled here; a write request for Files.FileHash changes
					// nothing and returns "".
					return ((ZipEntryData)this.cmk.vS(query.r())).nY();
				}
			}
			else if (query.r("forceZip64Format"))
			{
				if (query.s())
				{
					return this.forceZip64.ToString();
				}
				this.forceZip64 = query.Y();
			}
			else if (query.r("usePlatformCompressionApi"))
			{
				if (query.s())
				{
					return this.usePlatformCompressionApi.ToString();
				}
				this.usePlatformCompressionApi = query.Y();
			}
			else
			{
				return base.GetSettingValue(query);
			}
			return "";
		}

		/// <summary>
		/// Set only to null in this code, in SetArchiveFileName.
		/// </summary>
		private byte[] archiveBytes = null;
		protected internal string Comment = "";
		internal bool MarkAsText = false;
		internal bool StreamingEncryption = false;
		internal bool Encryption = false;
		private bool ignoreVersion = false;
		private bool useFileModifiedByte = false;
		private bool inheritPermissions = false;
		private string password = "";
		private int defaultEncryptionAlgorithm = 0;
		private long startingOffset = 0L;

		private int compressionMethod = 0;
		/// <summary>
		/// subAllocSize 64 and maximumModelOrder 16 are passed to DeflateCompressor when
		/// compressionMethod is 1; blockSize 9 goes to BlockCompressor when it is 2.
		/// </summary>
		private int subAllocSize = 64;
		private int maximumModelOrder = 16;
		private int blockSize = 9;
		/// <summary>
		/// With the default true, each SaveArchive finishes and closes its writer; false keeps the
		/// writer for later calls.
		/// </summary>
		private bool closeAfterCompress = true;
		/// <summary>
		/// Holds IdleState or CompressingState; CompressingState means Writer is still open from an
		/// earlier SaveArchive.
		/// </summary>
		private int state = IdleState;
		private bool forceZip64 = false;
		private bool archiveLoaded = false;
		private bool usePlatformCompressionApi = false;

		/// <summary>
		/// Set by SaveArchive and set back to null when the archive is finished.
		/// </summary>
		internal IArchiveWriter Writer = null;

		public ZipWriterBase(object listener, object owner) : base(owner)
		{
			// Only a ProgressListener is stored in base.w; any other listener object leaves w
			// unchanged here.
			bool isListener = listener is ProgressListener;
			if (isListener)
			{
				base.w = (ProgressListener)listener;
			}
		}

		/// <summary>
		/// Reads the whole source in chunks of IArchiveComponent.T bytes until Ux returns -1 and
		/// feeds each chunk to Crc32Calculator. This is a full extra pass before the data pass in
		/// CreateEntryHeader.
		/// </summary>
		private long ComputeCrc(string path, SourceStream stream)
		{
			long result;
			bool fromFile = stream == null;
			if (fromFile)
			{
				FileSource source = new FileSource(path);
				// T - 1 + 1 is just T, the chunk size used for each read.
				byte[] buffer = new byte[IArchiveComponent.T - 1 + 1];
				int count = 0;
				Crc32Calculator crc = new Crc32Calculator();
				while (!((count = source.Ux(buffer, 0, IArchiveComponent.T)) == -1))
				{
					crc.US(buffer, 0, count);
				}
				source.Qn();
				result = crc.vC();
			}
			else
			{
				long total = 0L;
				byte[] buffer = new byte[IArchiveComponent.T - 1 + 1];
				int count = 0;
				Crc32Calculator crc = new Crc32Calculator();
				while (!((count = stream.Ux(buffer, 0, IArchiveComponent.T)) == -1))
				{
					total += (long)count;
					crc.US(buffer, 0, count);
				}
				// The byte total is negated before the Qp call; for example, 5000 bytes read gives
				// Qp(-5000). Error 106 follows when Qv() is false.
				stream.Qp(-total);
				bool cannotSeek = !stream.Qv();
				if (cannotSeek)
				{
					throw new ErrorFormatter(106, "The input stream does not support seeking. Please use a stream that supports seeking.");
				}
				result = crc.vC();
			}
			return result;
		}

		public EntryHeader CreateEntryHeader(string name, string path, int attributes, string fileComment, SourceStream stream, long modifiedTime, IArchiveWriter writer, int encryptionAlgorithm, string entryPassword, bool entryEncryption, int compressionLevel, bool readFromFile, byte[] salt)
		{
			// Per-chunk progress through b is reported only for these two writer types.
			bool reportProgress = writer is StreamArchiveWriter || writer is SecondaryArchiveWriter;

			EntryHeader header = new EntryHeader(name);
			bool condition;
			// The modified time comes from the file itself only when reading from a path with no
			// stream; otherwise the caller's modifiedTime is used.
			if (stream == null && readFromFile)
			{
				header.Oh(new PathInfo(path).d());
			}
			else
			{
				header.Oh(modifiedTime);
			}
			header.Oq(attributes);
			header.Ow(fileComment);
			header.OA(this.GetMarkAsText());

			// When mm(path) holds or attribute bit 16 is set, the header gets zeroed fields and is
			// written with no data and no nS call, and the method returns it straight away.
			condition = (!this.mm(path)) && ((long)(attributes & 16) != (long)16);
			if (!condition)
			{
				header.q(0);
				header.OU(10);
				header.Z(0L);
				header.b(0L);
				writer.fS(header);
			}
			else
			{
				// A negative level means the component default cmg; for example, -1 becomes cmg
				// before it is stored with i.
				condition = compressionLevel < 0;
				if (condition)
				{
					compressionLevel = this.cmg;
				}
				header.i(compressionLevel);
				// Level 0 is stored like the no-data branch with q(0) and OU(10). Any other level
				// uses compressionMethod to pick q 8, 98 or 12, and only method 0 passes the level
				// on through fv. An unknown method leaves q unset.
				condition = compressionLevel == 0;
				if (condition)
				{
					header.q(0);
					header.OU(10);
				}
				else
				{
					switch (this.compressionMethod)
					{
						case 0:
							{
								header.q(8);
								writer.fv(compressionLevel);
								break;
							}

						case 1:
							{
								header.q(98);
								break;
							}

						case 2:
							{
								header.q(12);
								break;
							}

						default:
							break;
					}
				}
				// Encryption is set up when either password is non-empty. A component password
				// replaces the entry password, the entry's encryption flag (with Encryption) and
				// the algorithm (with defaultEncryptionAlgorithm).
				condition = (this.password.Equals("") && entryPassword.Equals(""));
				if (!condition)
				{
					header.JX(base.s);

					if (this.password.Equals(""))
						header.Jb(entryPassword);
					else
						header.Jb(this.password);

					header.JO(true);

					if (this.password.Equals(""))
					{
						header.Jh(entryEncryption);
					}
					else
					{
						header.Jh(this.Encryption);
					}

					header.Jm(salt);

					if (!this.password.Equals(""))
						encryptionAlgorithm = this.defaultEncryptionAlgorithm;

					// With algorithm 0, a CRC is computed up front by ComputeCrc, unless
					// useFileModifiedByte is set, in which case X(true) is set instead; other
					// algorithms are recorded with Ji.
					condition = encryptionAlgorithm == 0;
					if (condition)
					{
						condition = this.useFileModifiedByte;
						if (!condition)
						{
							header.m(this.ComputeCrc(path, stream));
						}
						else
						{
							header.X(true);
						}
					}
					else
					{
						header.Ji(encryptionAlgorithm);
					}
				}

				// The Zip64 flag is set when the stream length or the file size is above
				// ArchiveLimits.t, or when forceZip64 is on.
				condition = stream != null && stream.L.Length > ArchiveLimits.t;
				if (condition)
				{
					header.O(true);
				}
				else
				{
					condition = (new PathInfo(path).a() > ArchiveLimits.t);
					if (condition)
					{
						header.O(true);
					}
				}

				condition = this.forceZip64;
				if (condition)
				{
					header.O(true);
				}

				// The header goes to the writer before any data, so every field above must be
				// final by this point.
				writer.fS(header);
				condition = stream == null && readFromFile;
				if (condition)
				{
					stream = new FileSource(path);
				}
				condition = stream != null;
				if (condition)
				{
					System.Security.Cryptography.HashAlgorithm hash = null;
					// A hash is created only when Y() is not rejected by XQ; an unsupported name
					// surfaces as error 300 instead of a CryptographicException.
					condition = (ByteEncoding.XQ(((IArchiveComponent)this).Y()));
					if (!condition)
					{
						try
						{
							hash = HashAlgorithmFactory.T(((IArchiveComponent)this).Y());
						}
						catch (System.Security.Cryptography.CryptographicException)
						{
							throw new ErrorFormatter(300, "Not supported hash algorithm:" + ((IArchiveComponent)this).Y());
						}
					}
					byte[] buffer = new byte[IArchiveComponent.T - 1 + 1];
					int count = 0;
					try
					{
						byte[] hashOutput = new byte[IArchiveComponent.T - 1 + 1];
						// The loop ends at end of input or once the o flag is set. Each chunk is
						// counted into cmh, may be reported, is hashed, is written with UU and is
						// followed by JI(0).
						while (!((count = stream.Ux(buffer, 0, IArchiveComponent.T)) == -1 || ((IArchiveComponent)this).o))
						{
							this.cmh += count;
							condition = reportProgress;
							if (condition)
							{
								this.b(null, 0, ((IArchiveComponent)this).f, this.cmh);
							}
							condition = count > 0 && hash != null;
							if (condition)
							{
								try
								{
									hash.TransformBlock(buffer, 0, count, hashOutput, 0);
								}
								catch (System.Security.Cryptography.CryptographicException ex)
								{
									throw new ErrorFormatter(301, "Error computing hash:" + ErrorFormatter.GetMessage(ex));
								}
							}
							writer.UU(buffer, 0, count);
							this.JI(0);
						}
						condition = hash != null;
						if (condition)
						{
							try
							{
								// Finishing with an empty final block completes the digest, which
								// is stored on the header with h.
								hash.TransformFinalBlock(EmptyBytes.cfk, 0, 0);
							}
							catch (System.Security.Cryptography.CryptographicException ex)
							{
								throw new ErrorFormatter(301, "Error computing hash:" + ErrorFormatter.GetMessage(ex));
							}
							header.h(hash.Hash);
						}
					}
					finally
					{
						// The finally block closes the stream even when writing or hashing throws,
						// including a stream supplied by the caller.
						stream.Qn();
					}
				}
				// A stopped run returns null without calling nS; WriteEntry checks the same flag
				// before touching the header.
				condition = ((IArchiveComponent)this).o;
				if (condition)
				{
					return null;
				}
				writer.nS();
			}
			return header;
		}

		protected internal virtual void WriteEntry(int index, IArchiveWriter writer)
		{
			// skip is a one-element array so that h can change the q(...) result before element 0
			// is read.
			bool[] skip = new bool[] { this.q(((ZipEntry)this.cmk.vJ(index)).G(), index) };
			this.h(index, skip);
			bool condition = skip[0];
			if (!condition)
			{
				// Attributes are read from the file only when nI() is null and mm holds for the
				// entry's path.
				bool needsAttributes = ((ZipEntry)this.cmk.vJ(index)).nI() == null && this.mm(((ZipEntry)this.cmk.vJ(index)).G());
				if (needsAttributes)
				{
					int fileAttributes = this.a(new PathInfo(((ZipEntry)this.cmk.vJ(index)).G()), true);
					((ZipEntry)this.cmk.vJ(index)).h(fileAttributes);
				}
				int attributes = ((ZipEntry)this.cmk.vJ(index)).V();
				string entryPassword = ((ZipEntry)this.cmk.vJ(index)).nD();
				condition = entryPassword == null;
				if (condition)
				{
					entryPassword = "";
				}
				// A ProgressListener can put a different password into the array slot; the
				// replacement is used only when it differs from the original.
				string[] passwords = new string[] { entryPassword };
				this.NotifyEntry(index, passwords);
				condition = !entryPassword.Equals(passwords[0]);
				if (condition)
				{
					entryPassword = passwords[0];
				}
				EntryHeader header = this.CreateEntryHeader(((ZipEntry)this.cmk.vJ(index)).u(), ((ZipEntry)this.cmk.vJ(index)).G(), attributes, ((ZipEntry)this.cmk.vJ(index)).q(), ((ZipEntry)this.cmk.vJ(index)).nI(), DateTimeHelper.O(((ZipEntry)this.cmk.vJ(index)).h()), writer, ((ZipEntry)this.cmk.vJ(index)).nn(), entryPassword, ((ZipEntry)this.cmk.vS(index)).Y(), ((ZipEntry)this.cmk.vS(index)).W(), ((ZipEntry)this.cmk.vS(index)).a(), ((ZipEntry)this.cmk.vS(index)).na());

				// The header is null after a stop, so the results are copied back to the entry and
				// O(index) is called only on a normal run.
				condition = !((IArchiveComponent)this).o;
				if (condition)
				{
					((ZipEntry)this.cmk.vS(index)).N(header.l());
					((ZipEntry)this.cmk.vJ(index)).m(header.h());
					((ZipEntry)this.cmk.vJ(index)).Cj(header.O());
					((ZipEntry)this.cmk.vJ(index)).l(true);
					((ZipEntry)this.cmk.vJ(index)).CP(header.G());
					this.O(index);
				}
			}
		}

		public void SetSourceStream(SourceStream stream)
		{
			base.J = stream;
		}

		public ICompressor CreateCompressor()
		{
			ICompressor result;
			// Method 1 gives DeflateCompressor and method 2 gives BlockCompressor; method 0 and
			// any unknown value give StoreCompressor.
			switch (this.compressionMethod)
			{
				case 0:
					{
						result = new StoreCompressor();
						break;
					}

				case 1:
					{
						result = new DeflateCompressor(this.GetMaximumModelOrder(), this.GetSubAllocSize());
						break;
					}

				case 2:
					{
						result = new BlockCompressor(this.blockSize);
						break;
					}

				default:
					{
						result = new StoreCompressor();
						break;
					}
			}
			return result;
		}

		public override void SaveArchive()
		{
			bool p;
			try
			{
				// A new writer is set up only from the idle state. In CompressingState the
				// existing Writer is reused after base.q(), and further entries are appended to
				// it.
				p = this.state == IdleState;
				if (p)
				{
					// Nothing happens when vv() is false.
					p = !this.vv();
					if (p)
					{
						return;
					}

					// clw 2 marks a save in progress; JarWriter.SetManifest refuses to run while
					// it is set, and it returns to 0 at the end or on error.
					this.clw = 2;

					PathInfo archiveFile;
					if (!((IArchiveComponent)this).f.Equals(""))
						archiveFile = new PathInfo(((IArchiveComponent)this).f);
					else
						archiveFile = null;

					ICompressor compressor = CreateCompressor();

					// With a clz value the writer wraps clz, and this is passed as the fourth
					// argument only in stream mode. Otherwise stream mode uses a null target (no
					// file name) or a PathStream, and the default case opens the file "rw" for
					// StreamArchiveWriter.
					bool streamMode = ((IArchiveComponent)this).R;
					if (streamMode && this.clz != null)
					{
						this.Writer = new ZipArchiveWriter(this.clz, compressor, base.s, this);
					}
					else if (this.clz != null)
					{
						this.Writer = new ZipArchiveWriter(this.clz, compressor, base.s, null);
					}
					else if (streamMode && archiveFile == null)
					{
						this.Writer = new ZipArchiveWriter(null, compressor, base.s, this);
					}
					else if (streamMode)
					{
						this.Writer = new ZipArchiveWriter(new PathStream(archiveFile), compressor, base.s, this);
					}
					else
					{
						this.Writer = new StreamArchiveWriter(new FileStreamWrapper(archiveFile, "rw"), compressor, base.s);
					}

					this.Writer.ft(this.GetStartingOffset());
					this.Writer.fn(true);
					this.Writer.ff(this.Comment);

					// Zip64 output is switched on when cmi is above ArchiveLimits.t, when forced,
					// or when there are 65534 or more entries; for example, exactly 65534 entries
					// is enough.
					p = this.cmi > ArchiveLimits.t || this.forceZip64;
					if (p)
					{
						this.Writer.fJ(true);
					}

					p = (this.cmk.F() >= 65534);
					if (p)
					{
						this.Writer.fJ(true);
					}

					// A component password with streamed or clz output requires
					// StreamingEncryption; without it, V is called with error 106.
					p = (!this.password.Equals("") && (streamMode || this.clz != null));
					if (p)
					{
						p = !this.StreamingEncryption;
						if (p)
						{
							this.V(106, "Streaming not supported while encrypting zip files.");
						}
					}

					p = !this.GetCloseAfterCompress();
					if (p)
					{
						this.state = CompressingState;
					}
				}
				else
				{
					base.q();
				}

				int x = 0;
				while (x < this.cmk.F())
				{
					// Only entries flagged in R are written, and writing stops being attempted
					// once o is set.
					p = (this.R[x] && !((IArchiveComponent)this).o);
					if (p)
					{
						this.WriteEntry(x, this.Writer);
					}
					x += 1;
				}

				p = this.GetCloseAfterCompress();
				if (p)
				{
					p = !((IArchiveComponent)this).o;
					if (p)
					{
						// nn is skipped after a stop; Qn is called only when clz is null or y is
						// set.
						this.Writer.nn();
					}

					p = this.clz == null || this.y;
					if (p)
					{
						this.Writer.Qn();
					}

					this.Writer = null;
					this.state = IdleState;
				}
			}
			catch (System.Exception ex)
			{
				// The state is reset before anything else so that a failed save cannot leave the
				// next call in CompressingState; errors while closing the writer are ignored.
				this.state = IdleState;
				try
				{
					p = (this.clz == null || this.y) && this.Writer != null;
					if (p)
					{
						this.Writer.Qn();
					}
				}
				catch (System.Exception)
				{
				}

				this.clw = 0;
				// IOExceptions go to m, ErrorFormatter is rethrown as is, and anything else
				// becomes error 700 that includes the type name, e.g. "Unknown exception type
				// (InvalidOperationException): ...".
				p = ex is System.IO.IOException;
				if (p)
				{
					this.m((System.IO.IOException)ex);
				}
				else
				{
					p = ex is ErrorFormatter;
					if (p)
					{
						throw;
					}
					string msEx = ex.GetType().Name;
					string msg = "Unknown exception type (" + msEx + "): " + ErrorFormatter.GetMessage(ex);
					throw new ErrorFormatter(700, msg);
				}
			}

			this.clw = 0;

			// After a stop, PathInfo(f).m() is attempted with its errors ignored, and then all
			// settings cleared by ResetSettings are reset.
			p = ((IArchiveComponent)this).o;
			if (p)
			{
				try
				{
					new PathInfo(((IArchiveComponent)this).f).m();
				}
				catch (System.Exception)
				{
				}
				this.ResetSettings();
			}
		}

		private void LoadEntries(ArchiveReader reader)
		{
			this.cmk.Clear();
			int index = 0;
			while (index < reader.O)
			{
				EntryHeader header = reader.l(index);
				this.AddEntry();
				((ZipEntry)this.cmk.vJ(index)).b(DateTimeHelper.q(header.Fw()));
				((ZipEntry)this.cmk.vJ(index)).P(this.V(header.F()).Replace('\u00A0', 'á'));
				((ZipEntry)this.cmk.vJ(index)).r(this.l(header.F()).Replace('\u00A0', 'á'));
				((ZipEntry)this.cmk.vJ(index)).m(header.h());
				((ZipEntry)this.cmk.vJ(index)).Cj(header.O());
				((ZipEntry)this.cmk.vJ(index)).h(header.Fr());
				((ZipEntry)this.cmk.vJ(index)).e(header.FM());
				((ZipEntry)this.cmk.vJ(index)).CG(this.password);
				((ZipEntry)this.cmk.vJ(index)).Ch(header.b());
				((ZipEntry)this.cmk.vJ(index)).N(header.l());
				((ZipEntry)this.cmk.vJ(index)).Cl(header.Fq() ? header.Fd() : 0);
				((ZipEntry)this.cmk.vJ(index)).l(true);
				index++;
			}
			this.Comment = reader.ddt;
			this.archiveLoaded = true;
		}

		public override void OpenArchive()
		{
			// A busy component is rejected with error 125 before clw is set to 1.
			bool condition = ((IArchiveComponent)this).a();
			if (condition)
			{
				this.V(125, "Component is busy.");
			}

			this.clw = 1;

			try
			{
				condition = this.Reader != null;
				if (condition)
				{
					this.CloseReader();
				}

				// The source is chosen in this order: base.J, then non-empty archiveBytes, then
				// the file name f, which must not be empty (error 119).
				condition = base.J != null;
				if (condition)
				{
					this.Reader = new ArchiveReader(base.J, base.s, base.w, this.ignoreVersion);
				}
				else
				{
					condition = (this.archiveBytes == null || this.archiveBytes.Length == 0);
					if (condition)
					{
						condition = ((IArchiveComponent)this).f.Equals("");
						if (condition)
						{
							this.V(119, "A valid archive filename must be specified.");
						}
						this.Reader = new ArchiveReader(((IArchiveComponent)this).f, base.s, base.w, this.ignoreVersion);
					}
					else
					{
						this.Reader = new ArchiveReader(this.archiveBytes, base.s, base.w, this.ignoreVersion);
					}
				}

				this.Reader.b(this.usePlatformCompressionApi);

				this.LoadEntries(this.Reader);

				this.Reader.W();
			}
			catch (System.Exception ex)
			{
				// On failure the entry list is emptied so that no partial entries remain, and the
				// exception is passed to m.
				this.cmk.Clear();
				((IArchiveComponent)this).q();
				this.m(ex);
			}
		}

		protected internal override void PrepareEntryName(int index)
		{
			// Only a non-empty entry password is handed to the reader, as bytes from
			// GetPasswordBytes.
			string entryPassword = ((ZipEntry)this.cmk.vS(index)).nD();
			bool hasPassword = !entryPassword.Equals("");
			if (hasPassword)
			{
				this.Reader.F(this.GetPasswordBytes(entryPassword));
			}
		}

		protected internal override void FlushReader()
		{
			this.Reader.qg();
		}

		protected internal override void CompleteReader()
		{
			this.Reader.W();
		}

		protected internal void CloseReader()
		{
			bool isOpen = this.Reader != null;
			if (isOpen)
			{
				this.Reader.m();
			}
		}

		protected internal override void ExtractEntry(int index)
		{
			try
			{
				EntryHeader header = this.Reader.l(index);

				// Entries with attribute bit 16 are only created as directories under cmj, when
				// the name from G is non-empty and L holds; a failed create gives error 113.
				bool condition = (header.Fr() & 16) != 0;
				if (condition)
				{
					condition = ((ZipEntry)this.cmk.vJ(index)).G().Length > 0 & this.L;
					if (condition)
					{
						string directory = this.cmj + ((ZipEntry)this.cmk.vJ(index)).G();
						condition = !new PathInfo(directory).F();
						if (condition)
						{
							bool created = new PathInfo(directory).l();
							condition = !created;
							if (condition)
							{
								this.V(113, "Failed to create necessary directories.");
							}
						}
					}
				}
				else
				{
					bool extracted = this.q(((ZipEntry)this.cmk.vJ(index)).G(), ((ZipEntry)this.cmk.vJ(index)).u(), this.Reader.u(index), this.Reader.l(index).Fw(), index);
					// Attributes are applied with Y only after a successful extract, when not
					// stopped, when L holds and when the target name is non-empty.
					condition = (extracted & !((IArchiveComponent)this).o) & this.L & !((ZipEntry)this.cmk.vJ(index)).G().Equals("");
					if (condition)
					{
						this.Y(new PathInfo(this.cmj + ((ZipEntry)this.cmk.vJ(index)).G()), ((ZipEntry)this.cmk.vJ(index)).V());
					}
				}
			}
			catch (System.IO.IOException ex)
			{
				this.m(ex);
			}
			catch (ErrorFormatter ex)
			{
				// Error 105 leads to a password request through NotifyEntry. If the listener
				// leaves the slot empty, the error is rethrown; otherwise the password is stored
				// and the extract is retried recursively, once for each password the listener
				// supplies.
				bool needsPassword = ex.O() == 105;
				if (needsPassword)
				{
					string[] passwords = new string[] { "" };
					this.NotifyEntry(index, passwords);
					needsPassword = passwords[0].Length == 0;
					if (needsPassword)
					{
						throw ex;
					}
					((ZipEntry)this.cmk.vS(index)).CG(passwords[0]);

					this.PrepareEntryName(index);
					this.ExtractEntry(index);
				}
				else
				{
					throw ex;
				}
			}
		}

		protected internal override void DisposeReader()
		{
			bool isOpen = this.Reader != null;
			if (isOpen)
			{
				this.CloseReader();
			}
		}

		public override void ResetSettings()
		{
			// Compression method, SubAllocSize, model order, block size and the
			// close-after-compress flag keep their values here.
			base.ResetSettings();
			this.SetPassword("");
			this.SetComment("");
			this.SetMarkAsText(false);
			this.startingOffset = 0L;
			this.archiveLoaded = false;
			this.usePlatformCompressionApi = false;
			this.forceZip64 = false;
			this.state = IdleState;
		}

		public void NotifyEntry(int index, string[] passwords)
		{
			// Without a ProgressListener in w, no listener is called and the passed array is left
			// unchanged.
			bool hasListener = base.w != null && base.w is ProgressListener;
			if (hasListener)
			{
				((ProgressListener)base.w).O(index, passwords);
			}
		}

		/// <summary>
		/// Static but not readonly; the values 0 and 1 tell the two SaveArchive modes apart.
		/// </summary>
		private static int IdleState = 0;
		private static int CompressingState = 1;
	}

	/// <summary>
	/// Calls base.r with "UTF-8" both at construction and in ResetSettings.
	/// </summary>
	internal sealed class JarWriter : ZipWriterBase
	{
		/// <summary>
		/// Attached only to the META-INF/ directory header written by WriteEntry.
		/// </summary>
		private byte[] metaInfExtraField;
		/// <summary>
		/// These flags are set by SaveArchive and cleared by WriteEntry once the matching entry has
		/// been written, so each special entry is handled once per save.
		/// </summary>
		private bool writeMetaInfDirectory;
		private bool writeDefaultManifest;


		private void InitializeExtraField()
		{
			this.metaInfExtraField = new byte[4];
			this.metaInfExtraField[0] = 254;
			this.metaInfExtraField[1] = 202;
			this.metaInfExtraField[2] = 0;
			this.metaInfExtraField[3] = 0;
		}

		/// <summary>
		/// Filled by OpenArchive from the manifest entry's G() value, or set through SetManifest.
		/// </summary>
		private string manifest = "";

		public JarWriter(object listener, object owner) : base(listener, owner)
		{
			this.InitializeExtraField();
			base.r("UTF-8");
			bool isJarSource = listener is JarSource;
			if (isJarSource)
			{
				base.w = (JarSource)listener;
			}
		}

		private byte[] CreateManifestBytes()
		{
			// The built-in manifest holds only the version line followed by a blank line.
			string text = "Manifest-Version: 1.0\n\n";
			byte[] bytes = ByteEncoding.Xd(text);
			return bytes;
		}

		public string GetManifest()
		{
			string value = this.manifest;
			return value;
		}
		public void SetManifest(string value)
		{
			// Changing the manifest is refused while clw is 2, that is, during a save.
			bool busy = this.clw == 2;
			if (busy)
			{
				this.V(125, "Component is busy.");
			}
			this.manifest = this.V(value);
		}
		protected internal override void AddEntry()
		{
			this.cmk.Add(new JarEntry());
		}
		public override void SaveArchive()
		{
			bool condition = ((IArchiveComponent)this).a();
			if (condition)
			{
				this.V(125, "Component is busy.");
			}

			int metaInfIndex = -1;
			int manifestIndex = -1;
			int index = 0;
			// Names are compared in upper case, with or without a leading slash, and the scan
			// stops once both entries are found.
			while (index < this.cmk.F() & (metaInfIndex == -1 | manifestIndex == -1))
			{
				string entryName = ((JarEntry)this.cmk.vJ(index)).u();
				condition = entryName.ToUpper().Equals("META-INF/");
				if (condition)
				{
					metaInfIndex = index;
				}
				else
				{
					condition = entryName.ToUpper().Equals("/META-INF/");
					if (condition)
					{
						metaInfIndex = index;
					}
					else
					{
						condition = entryName.ToUpper().Equals("META-INF/MANIFEST.MF") || entryName.ToUpper().Equals("/META-INF/MANIFEST.MF");
						if (condition)
						{
							manifestIndex = index;
						}
					}
				}
				index += 1;
			}
			condition = manifestIndex == -1;
			// A missing manifest is inserted at index 0 with attributes 32.
			if (condition)
			{
				this.cmk.s(0, new JarEntry());
				((JarEntry)this.cmk.vJ(0)).P("META-INF/MANIFEST.MF");
				((JarEntry)this.cmk.vJ(0)).r(this.manifest);
				((JarEntry)this.cmk.vJ(0)).h(32);
				((JarEntry)this.cmk.vJ(0)).e("");
				manifestIndex = 0;
			}
			condition = metaInfIndex == -1;
			// A missing META-INF/ is then inserted ahead of it, which moves the manifest up by
			// one. For example, [a.txt] becomes [META-INF/, META-INF/MANIFEST.MF, a.txt], and
			// manifestIndex ends at 1.
			if (condition)
			{
				this.cmk.s(0, new JarEntry());
				((JarEntry)this.cmk.vJ(0)).P("META-INF/");
				((JarEntry)this.cmk.vJ(0)).r("");
				((JarEntry)this.cmk.vJ(0)).h(16);
				((JarEntry)this.cmk.vJ(0)).e("");
				manifestIndex = manifestIndex + 1;
			}

			condition = !this.manifest.Equals("");
			if (condition)
			{
				((JarEntry)this.cmk.vJ(manifestIndex)).r(this.manifest);
			}

			this.writeMetaInfDirectory = true;
			// The built-in manifest is written only when the manifest entry's G() is empty.
			this.writeDefaultManifest = ((JarEntry)this.cmk.vJ(manifestIndex)).G().Equals("");

			base.SaveArchive();
		}

		public override void OpenArchive()
		{
			base.OpenArchive();
			this.manifest = "";
			int index = 0;
			while (index < this.cmk.F())
			{
				string entryName = ((JarEntry)this.cmk.vJ(index)).u().ToUpper();
				bool isManifest = entryName.Equals("META-INF/MANIFEST.MF") || entryName.Equals("/META-INF/MANIFEST.MF");
				if (isManifest)
				{
					this.manifest = ((JarEntry)this.cmk.vJ(index)).G();
					break;
				}
				index += 1;
			}
		}

		protected internal override void WriteEntry(int index, IArchiveWriter writer)
		{
			string entryName = ((JarEntry)this.cmk.vJ(index)).u().ToUpper();
			bool condition = this.writeMetaInfDirectory;
			if (condition)
			{
				// Only the exact name "META-INF/" matches here; a "/META-INF/" entry goes through
				// the base path. This header carries the extra field and attribute 16 and has no
				// data.
				condition = entryName.Equals("META-INF/");
				if (condition)
				{
					this.h(index, new bool[1]);
					this.writeMetaInfDirectory = false;
					EntryHeader header = new EntryHeader("META-INF/");
					header.Ov(this.metaInfExtraField);
					header.q(8);
					header.FO();
					header.Oq(16);
					writer.fS(header);
					writer.nS();

					this.O(index);
					return;
				}
			}
			condition = this.writeDefaultManifest;
			if (condition)
			{
				condition = entryName.Equals("META-INF/MANIFEST.MF");
				if (condition)
				{
					this.h(index, new bool[1]);
					this.writeDefaultManifest = false;
					EntryHeader header = new EntryHeader("META-INF/MANIFEST.MF");
					header.q(8);
					header.FO();
					writer.fS(header);
					// The built-in manifest bytes are written in place of any data for this entry.
					byte[] content = this.CreateManifestBytes();
					writer.UU(content, 0, content.Length);
					writer.nS();

					this.O(index);
					return;
				}
			}
			base.WriteEntry(index, writer);
		}

		protected internal override void ExtractEntry(int index)
		{
			string entryName = ((JarEntry)this.cmk.vJ(index)).u().ToUpper();
			// When manifest text is known and no stop is pending, the manifest entry is extracted
			// with that text as both name arguments; other entries, and password retries, go
			// through the base ExtractEntry.
			bool isManifest = ((entryName.Equals("META-INF/MANIFEST.MF") || entryName.Equals("/META-INF/MANIFEST.MF")) && !this.manifest.Equals("")) && !((IArchiveComponent)this).o;
			if (isManifest)
			{
				try
				{
					this.q(this.manifest, this.manifest, this.Reader.u(index), this.Reader.l(index).Fw(), index);
				}
				catch (System.IO.IOException ex)
				{
					this.m(ex);
				}
			}
			else
			{
				base.ExtractEntry(index);
			}
		}
		public override void ResetSettings()
		{
			base.ResetSettings();
			// SetManifest raises the busy error while a save is in progress, so a reset fails at
			// that point.
			this.SetManifest("");
			base.r("UTF-8");
		}
	}

	/// <summary>
	/// Has no members of its own; it exists so that JarWriter's casts to JarEntry succeed on
	/// entries created by its AddEntry.
	/// </summary>
	internal sealed class JarEntry : ZipEntry
	{
		public JarEntry() : base()
		{
		}
	}

}

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Utilities.Bzip2;

namespace GoogleSheets {
	/// <summary>
	/// The options of the zip component that its writers read: Y the encoding of names and
	/// passwords ("" is UTF-8), K sets it; s the stream the archive is written to (none: a file);
	/// cgy the size of the buffers data is copied in.
	/// </summary>
	internal class ArchiveOptionsBase {
		public static readonly int cgy = 16384;
		protected internal string Y = "";
		protected internal ArchiveStream s;

		public void K(string encoding) { Y = encoding ?? ""; }

		/// <summary>The encoding of names and passwords.</summary>
		internal static Encoding NameEncoding(string encoding) {
			return ErrorContext.fY(encoding) ? new UTF8Encoding(false) : Encoding.GetEncoding(encoding);
		}
	}

	/// <summary>Hands each piece of the archive written to the component's progress event (StreamArchiveWriter).</summary>
	internal interface IArchiveCallback {
		void WriteBuffer(byte[] buffer, int offset, int count);
	}

	/// <summary>A callback that gives the password of an entry (h: its index and a holder for the password).</summary>
	internal interface PasswordCallback {
		void h(int index, string[] password);
	}

	/// <summary>The callback of a manifest (Java package) archive writer.</summary>
	internal interface ManifestOptions {
	}

	/// <summary>The progress of the zip component: the archive's bytes when they go to the event (k), else none; true cancels.</summary>
	internal delegate bool ArchiveProgressHandler(byte[] data, int count, string archive, long bytesDone);

	/// <summary>
	/// The zip component the archive writers build on: the entries (c, one ArchiveEntry each, made
	/// by bM), the archive file (chd) or input stream (e), the folder entries are extracted to (Y),
	/// the state (l: 0 idle, 1 opening, 2 writing), the entries to write (Q, from bk) and their
	/// size (V), the progress (N, the Progress event; k sends the archive's bytes there), the
	/// cancel flag (cgt), the settings (Config, DV). Errors are ChecksumExceptions with a code.
	/// </summary>
	internal class ZipComponentBase : ArchiveOptionsBase {
		protected internal ObjectList c = new ObjectList();
		protected internal string chd = "";
		protected internal ArchiveStream e;
		protected new internal string Y = "";
		protected internal object cgz;
		protected internal object owner;
		protected internal int l;
		protected internal long N;
		protected internal long V;
		protected internal bool[] Q = new bool[0];
		protected internal bool cgt;
		protected internal bool cgw = true;
		protected internal bool k;
		protected internal bool b;
		protected internal int G = 6;
		private string hashAlgorithm = "";

		/// <summary>The progress of a write; a handler returning true cancels it.</summary>
		public event ArchiveProgressHandler Progress;

		public ZipComponentBase(object owner) { this.owner = owner; }

		public virtual void Db(string value) { chd = value ?? ""; }

		/// <summary>The settings the base knows: HashAlgorithm (the hash of each file written), ExtractToPath.</summary>
		protected internal virtual string DV(OptionReader request) {
			if (request.C("HashAlgorithm")) {
				if (request.s()) return hashAlgorithm;
				hashAlgorithm = request.E();
			} else if (request.C("ExtractToPath")) {
				if (request.s()) return Y;
				Y = request.E();
			} else {
				q(101, "Unknown configuration setting: " + request.Name);
			}
			return "";
		}

		/// <summary>The hash algorithm of the files written ("" none).</summary>
		protected internal string K() { return hashAlgorithm; }

		/// <summary>Whether the archive's bytes go to the progress event.</summary>
		protected internal bool p() { return k; }
		protected internal void A(bool value) { k = value; }

		protected internal virtual void bM() { c.Add(new ArchiveEntry()); }

		public virtual void bJ() {
			c.Clear();
			chd = "";
			e = null;
			s = null;
			Y = "";
			N = V = 0;
			cgt = false;
			l = 0;
		}

		public virtual void bS() { }
		public virtual void bQ() { }
		protected internal virtual void Dw(int index) { }
		protected internal virtual void br() { }
		protected internal virtual void bG() { }
		protected internal virtual void bw() { }
		protected internal virtual void DD(int index) { }

		protected internal bool u() { return l != 0; }

		/// <summary>Before a write: a target is needed; the entries not yet in the archive are chosen (Q) and their size summed (V).</summary>
		protected internal bool bk() {
			if (chd.Equals("") && s == null && !k) q(119, "A valid archive filename must be specified.");
			d();
			return true;
		}

		/// <summary>The entries not yet written are chosen again (a writer kept open appends them).</summary>
		protected internal void d() {
			Q = new bool[c.R()];
			V = 0;
			N = 0;
			for (int index = 0; index < c.R(); index++) {
				ArchiveEntry entry = (ArchiveEntry)c.I(index);
				Q[index] = !entry.IsInArchive();
				if (!Q[index]) continue;
				if (entry.Rh() != null && entry.Rh().lk()) V += entry.Rh().t.Length;
				else if (!ErrorContext.fY(entry.C())) V += new FilePath(entry.C()).L();
			}
		}

		/// <summary>After a failed open.</summary>
		protected internal void W() { l = 0; }

		protected internal void q(int code, string message) { throw new ChecksumException(code, message); }

		/// <summary>An I/O failure as the component's error.</summary>
		protected internal void t(Exception error) {
			if (error is ChecksumException) throw error;
			throw new ChecksumException(error is FileNotFoundException || error is DirectoryNotFoundException ? 102 : 100, ChecksumException.h(error));
		}

		/// <summary>Progress: the bytes written so far, and the archive's bytes when they go to the event.</summary>
		protected internal void t(byte[] data, int count, string archive, long bytesDone) {
			ArchiveProgressHandler handler = Progress;
			if (handler != null && handler(data, count, archive, bytesDone)) cgt = true;
		}

		/// <summary>A point between buffers where a cancel is seen (the flag is set by the progress handler).</summary>
		protected internal void DN(int percent) { }

		/// <summary>The file events (before and after each file); a subclass may skip a file. No listener here.</summary>
		protected internal virtual bool n(string path, int index) { return false; }
		protected internal virtual void h(int index, bool[] skip) { }
		protected internal virtual void C(int index) { }

		/// <summary>Whether a path names a folder.</summary>
		protected internal bool O(string path) {
			if (ErrorContext.fY(path)) return false;
			return path.EndsWith("/") || path.EndsWith("\\") || Directory.Exists(path);
		}

		/// <summary>The DOS attributes of a file (1 read-only, 2 hidden, 4 system, 16 folder, 32 archive).</summary>
		protected internal int v(FilePath path, bool folderBit) {
			FileAttributes attributes = File.GetAttributes(path.A());
			int value = (int)attributes & 0x27;
			if (folderBit && (attributes & FileAttributes.Directory) != 0) value |= 16;
			return value;
		}

		/// <summary>Gives an extracted file its attributes (read-only and hidden).</summary>
		protected internal void n(FilePath path, int attributes) {
			FileAttributes current = File.GetAttributes(path.A());
			if ((attributes & 1) != 0) current |= FileAttributes.ReadOnly;
			if ((attributes & 2) != 0) current |= FileAttributes.Hidden;
			File.SetAttributes(path.A(), current);
		}

		/// <summary>The name of an entry in the archive ('/' between folders).</summary>
		protected internal string RU(string name) { return name == null ? "" : name.Replace('\\', '/'); }

		/// <summary>The local path of an entry's name.</summary>
		protected internal string z(string name) { return name == null ? "" : name.Replace('/', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar); }

		/// <summary>Writes an entry's data to its file under the extract folder; false when nothing was written.</summary>
		protected internal bool o(string path, string name, ArchiveStream data, long modified, int index) {
			string target = Y + (ErrorContext.fY(path) ? z(name) : path);
			string folder = Path.GetDirectoryName(Path.GetFullPath(target));
			if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
			byte[] buffer = new byte[cgy];
			using (FileStream output = new FileStream(target, FileMode.Create, FileAccess.Write)) {
				int read;
				try {
					while ((read = data.xf(buffer, 0, buffer.Length)) != -1 && !cgt) output.Write(buffer, 0, read);
				} finally {
					data.lS();
				}
			}
			if (cgt) {
				File.Delete(target);
				return false;
			}
			File.SetLastWriteTimeUtc(target, TimeConverter.FromEpochMillis(modified).ToUniversalTime());
			return true;
		}
	}

	/// <summary>
	/// A setting given to the component: C tells its name (Files.x[index] matches Files.x), s that
	/// it is read (no value given), E the value, m, R and I the value as a bool, int and long, F the
	/// entry index.
	/// </summary>
	internal sealed class OptionReader {
		public readonly string Name;
		private readonly string value;
		private readonly int index;

		public OptionReader(string setting) {
			setting = setting ?? "";
			int eq = setting.IndexOf('=');
			string name = (eq < 0 ? setting : setting.Substring(0, eq)).Trim();
			value = eq < 0 ? null : setting.Substring(eq + 1);
			int bracket = name.IndexOf('[');
			if (bracket > 0 && name.EndsWith("]")) {
				index = int.Parse(name.Substring(bracket + 1, name.Length - bracket - 2), CultureInfo.InvariantCulture);
				name = name.Substring(0, bracket);
			}
			Name = name;
		}

		public bool C(string name) { return string.Equals(Name, name, StringComparison.OrdinalIgnoreCase); }
		public bool s() { return value == null; }
		public string E() { return value ?? ""; }
		public bool m() { return ErrorContext.ToBool(value, false); }
		public int R() { return int.Parse(value.Trim(), CultureInfo.InvariantCulture); }
		public long I() { return long.Parse(value.Trim(), CultureInfo.InvariantCulture); }
		public int F() { return index; }
	}

	/// <summary>
	/// An entry of the zip component: v/u its name in the archive, ya/C its local file, Rh the
	/// stream its data comes from, p(date)/F() its time, F(int)/g its attributes, E/h its comment,
	/// yd/Rm its password, A its encryption algorithm, L/R unique AES keys, O/p its compression
	/// level (-1 the component's), m() whether its data comes from the local file, RR/yT the salt,
	/// and what a write or an open tells of it: C(int) the method, yy and yx the sizes, yU the
	/// CRC, m(string) the hash, yJ the extra field's size, d(true) that it is in the archive.
	/// </summary>
	internal class ArchiveEntry {
		private string name = "", path = "", comment = "", password = "", hash = "";
		private ArchiveStream stream;
		private DateTime modified = DateTime.Now;
		private int attributes, algorithm, level = -1, method, extraSize;
		private bool uniqueKeys, inArchive, fromFile = true;
		private long compressedSize, size, crc;
		private byte[] salt;

		public string u() { return name; }
		public void v(string value) { name = value ?? ""; }
		public string C() { return path; }
		public void ya(string value) { path = value ?? ""; }
		public ArchiveStream Rh() { return stream; }
		public DateTime F() { return modified; }
		public void p(DateTime value) { modified = value; }
		public void F(int value) { attributes = value; }
		public int g() { return attributes; }
		public string h() { return comment; }
		public void E(string value) { comment = value ?? ""; }
		public string Rm() { return password; }
		public void yd(string value) { password = value ?? ""; }
		public int A() { return algorithm; }
		public bool R() { return uniqueKeys; }
		public void L(bool value) { uniqueKeys = value; }
		public int p() { return level; }
		public void O(int value) { level = value; }
		public bool m() { return fromFile; }
		public byte[] RR() { return salt; }
		public void yT(byte[] value) { salt = value; }
		public void C(int value) { method = value; }
		public void yy(long value) { compressedSize = value; }
		public void yx(long value) { size = value; }
		public void yU(long value) { crc = value; }
		public void m(string value) { hash = value ?? ""; }
		public string Rg() { return hash; }
		public void yJ(int value) { extraSize = value; }
		public void d(bool value) { inArchive = value; }
		public bool IsInArchive() { return inArchive; }
	}

	/// <summary>The entry of the archive writer: with a compression level, salt and file hash (the Files.x settings).</summary>
	internal class FileSettings : ArchiveEntry {
	}

	/// <summary>The data of an entry read back, its CRC checked when it is finished.</summary>
	internal sealed partial class Crc32VerifyingStream {
		public Crc32VerifyingStream(ArchiveStream data, long crc) {
			x = data;
			r = (int)crc;
		}
	}

	/// <summary>
	/// The header of one entry as written or read: its name (W), time (tR, milliseconds since
	/// 1970), attributes (tC/ti), comment (tF/tq), text flag (tI), method (C), version needed (tE),
	/// sizes (X uncompressed, R compressed; q() the uncompressed), level (I), the encryption:
	/// encoding (O), password (z), on (L), unique keys (m), salt (d), the check from the time (q) or
	/// a CRC read first (E), algorithm (A: 0 traditional, 1..3 AES 128/192/256); Zip64 (t), the
	/// hash (F, j its hex), an extra field (tt, tY its size), tM the time now, v the CRC.
	/// </summary>
	internal sealed class EntryHeader {
		internal string Name;
		internal long Modified, Size, CompressedSize, Crc, CheckCrc = -1, Offset;
		internal int Attributes, Method, Version = 20, Level = -1, Algorithm, Flags;
		internal string Comment = "", Encoding = "", Password = "";
		internal bool Text, Encrypted, UniqueKeys, TimeCheck, Zip64;
		internal byte[] Salt, Hash, Extra;

		public EntryHeader(string name) {
			Name = name ?? "";
			Modified = TimeConverter.ToEpochMillis(DateTime.Now);
		}

		public string W() { return Name; }
		public void tR(long value) { Modified = value; }
		public long tR() { return Modified; }
		public void tM() { Modified = TimeConverter.ToEpochMillis(DateTime.Now); }
		public void tC(int value) { Attributes = value; }
		public int ti() { return Attributes; }
		public void tF(string value) { Comment = value ?? ""; }
		public string tq() { return Comment; }
		public void tI(bool value) { Text = value; }
		public void C(int value) { Method = value; }
		public int C() { return Method; }
		public void tE(int value) { Version = value; }
		public void X(long value) { Size = value; }
		public long q() { return Size; }
		public void R(long value) { CompressedSize = value; }
		public long R() { return CompressedSize; }
		public void I(int value) { Level = value; }
		public void O(string value) { Encoding = value ?? ""; }
		public void z(string value) { Password = value ?? ""; }
		public void L(bool value) { Encrypted = value; }
		public void m(bool value) { UniqueKeys = value; }
		public void d(byte[] value) { Salt = value; }
		public void q(bool value) { TimeCheck = value; }
		public void E(long value) { CheckCrc = value; }
		public void A(int value) { Algorithm = value; }
		public void t(bool value) { Zip64 = value; }
		public void F(byte[] value) { Hash = value; }
		public string j() { return Hash == null ? "" : ByteConverter.BP(Hash); }
		public void tt(byte[] value) { Extra = value; }
		public bool tt() { return Extra != null && Extra.Length > 0; }
		public int tY() { return Extra == null ? 0 : Extra.Length; }
		public long v() { return Crc; }
	}

	/// <summary>What the archive writers take: the starting offset, comment and Zip64 flag first, then per entry its header, data and Flush, then Close and Finish.</summary>
	internal interface EntryWriter {
		void WriteInt64(long value);
		void SetFirstFlag(bool value);
		void SetSecondFlag(bool value);
		void WriteText(string value);
		void WriteCount(int value);
		void WriteInt32(int value);
		void WriteRecord(EntryHeader header);
		void Write(byte[] buffer, int offset, int count);
		void Flush();
		void Close();
		void Finish();
	}

	/// <summary>A stream the zip component reads or writes (t): xf reads (-1 at the end), lZ moves by an amount, lk tells it can move, lS closes, Finish releases.</summary>
	internal class ArchiveStream {
		internal Stream t;

		protected ArchiveStream() { }
		public ArchiveStream(Stream stream) { t = stream; }

		public virtual int xf(byte[] buffer, int offset, int count) {
			int read = t.Read(buffer, offset, count);
			return read == 0 && count > 0 ? -1 : read;
		}

		public void lZ(long amount) { if (t.CanSeek) t.Seek(amount, SeekOrigin.Current); }
		public bool lk() { return t != null && t.CanSeek; }
		public virtual void lS() { if (t != null) t.Dispose(); }
		public virtual void Finish() { lS(); }
	}

	/// <summary>A local file read.</summary>
	internal sealed class FileReader : ArchiveStream {
		public FileReader(string path) : base(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)) { }
	}

	/// <summary>A local file the archive is written to.</summary>
	internal sealed class StreamAdapter : ArchiveStream {
		public StreamAdapter(FilePath path) : base(new FileStream(path.A(), FileMode.Create, FileAccess.ReadWrite)) { }
	}

	/// <summary>A local file opened in a mode ("r" read, "rw" written anew).</summary>
	internal sealed class FileStreamOpener {
		internal readonly Stream Stream;
		public FileStreamOpener(FilePath path, string mode) {
			Stream = mode == "r" ? new FileStream(path.A(), FileMode.Open, FileAccess.Read) : new FileStream(path.A(), FileMode.Create, FileAccess.ReadWrite);
		}
	}

	/// <summary>The compressor of the archive's method: Open gives the stream an entry's data is compressed through.</summary>
	internal abstract class Compressor {
		public abstract Stream Open(Stream output, int level);
	}

	/// <summary>Deflate (method 8), the framework's.</summary>
	internal sealed class StoreCompressor : Compressor {
		public override Stream Open(Stream output, int level) {
			return new DeflateStream(output, level <= 5 ? CompressionLevel.Fastest : CompressionLevel.Optimal, true);
		}
	}

	/// <summary>PPMd (method 98) with its model order and memory size: no PPMd coder is at hand, so it is refused.</summary>
	internal sealed class DeflateCompressor : Compressor {
		private readonly int order, memory;
		public DeflateCompressor(int order, int memory) {
			this.order = order;
			this.memory = memory;
		}
		public override Stream Open(Stream output, int level) {
			throw new ChecksumException(111, "PPMd compression (order " + order + ", " + memory + " MB) is not supported.");
		}
	}

	/// <summary>BZip2 (method 12) with its block size, on BouncyCastle's coder.</summary>
	internal sealed class Bzip2Compressor : Compressor {
		private readonly int blockSize;
		public Bzip2Compressor(int blockSize) { this.blockSize = blockSize; }
		public override Stream Open(Stream output, int level) {
			return new CBZip2OutputStreamLeaveOpen(output, Math.Max(1, Math.Min(9, blockSize)));
		}
	}

	/// <summary>The CRC-32 of the bytes given (xQ); bl its value.</summary>
	internal sealed class Crc32Calculator {
		private static readonly uint[] Table = MakeTable();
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

		internal static uint Next(uint crc, byte b) { return Table[(crc ^ b) & 0xFF] ^ (crc >> 8); }

		public void xQ(byte[] buffer, int offset, int count) {
			for (int i = offset; i < offset + count; i++) value = Next(value, buffer[i]);
		}

		public long bl() { return (long)(value ^ 0xFFFFFFFF); }
	}

	/// <summary>A place in an archive written in parts: B moves it by an amount, O sets it.</summary>
	internal sealed class ArchivePosition {
		internal long Value;
		public void B(long amount) { Value += amount; }
		public void O(long value) { Value = value; }
	}

	/// <summary>Byte helpers of the zip component.</summary>
	internal static class ByteConverter {
		/// <summary>Text as bytes (UTF-8).</summary>
		public static byte[] BV(string text) { return new UTF8Encoding(false).GetBytes(text ?? ""); }
		/// <summary>Text as bytes in an encoding.</summary>
		public static byte[] iR(string text, string encoding) { return Encoding.GetEncoding(encoding).GetBytes(text ?? ""); }
		/// <summary>Bytes as hex.</summary>
		public static string BP(byte[] bytes) {
			StringBuilder text = new StringBuilder();
			if (bytes != null) foreach (byte b in bytes) text.Append(b.ToString("x2"));
			return text.ToString();
		}
		/// <summary>Hex as bytes.</summary>
		public static byte[] Bw(string hex) {
			hex = (hex ?? "").Trim();
			byte[] bytes = new byte[hex.Length / 2];
			for (int i = 0; i < bytes.Length; i++) bytes[i] = byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber);
			return bytes;
		}
		/// <summary>Bytes made the length given (cut, or zeros added), none given gives zeros.</summary>
		public static byte[] W(int length, byte[] bytes) { return C(length, bytes ?? new byte[0]); }
		public static byte[] C(int length, byte[] bytes) {
			byte[] result = new byte[length];
			Array.Copy(bytes, result, Math.Min(length, bytes.Length));
			return result;
		}
		public static bool BX(string text) { return string.IsNullOrEmpty(text); }
	}

	/// <summary>A hash algorithm by its name.</summary>
	internal static class HashFactory {
		public static HashAlgorithm s(string name) {
			HashAlgorithm hash = HashAlgorithm.Create(name);
			if (hash == null) throw new CryptographicException("Unknown hash algorithm: " + name);
			return hash;
		}
	}

	internal static class EmptyBytes {
		public static readonly byte[] bzn = new byte[0];
	}

	/// <summary>Times as milliseconds since 1970 (ToEpochMillis) and back (FromEpochMillis, local time).</summary>
	internal static class TimeConverter {
		private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
		public static long ToEpochMillis(DateTime time) { return (long)(time.ToUniversalTime() - Epoch).TotalMilliseconds; }
		public static DateTime FromEpochMillis(long milliseconds) { return Epoch.AddMilliseconds(milliseconds).ToLocalTime(); }

		internal static uint ToDos(long milliseconds) {
			DateTime time = FromEpochMillis(milliseconds);
			if (time.Year < 1980) time = new DateTime(1980, 1, 1);
			return (uint)(((time.Year - 1980) << 25) | (time.Month << 21) | (time.Day << 16) | (time.Hour << 11) | (time.Minute << 5) | (time.Second / 2));
		}

		internal static long FromDos(uint dos) {
			try {
				return ToEpochMillis(new DateTime((int)(dos >> 25) + 1980, (int)(dos >> 21) & 15, (int)(dos >> 16) & 31, (int)(dos >> 11) & 31, (int)(dos >> 5) & 63, (int)(dos & 31) * 2, DateTimeKind.Local));
			} catch (ArgumentException) {
				return 0;
			}
		}
	}

	internal static class ArchiveLimits {
		/// <summary>The largest size a classic header holds; beyond it Zip64 is used.</summary>
		public static readonly long D = 0xFFFFFFFFL;
	}

	/// <summary>
	/// The zip writer (EntryWriter) over a stream: every entry's local header with its sizes in a
	/// data descriptor after the data (so the target need not be moved back), the data compressed
	/// by the archive's compressor (stored at method 0) and encrypted with the traditional cipher or
	/// AES (WinZip AE-2), then the central directory, Zip64 records when asked for or needed, and
	/// the comment. B applies the starting offset (the archive's offsets count from the file start).
	/// </summary>
	internal class ZipStreamWriter : EntryWriter {
		private readonly Stream output;
		private readonly Compressor compressor;
		private readonly string encoding;
		private readonly List<EntryHeader> written = new List<EntryHeader>();
		private long position, startingOffset;
		private string comment = "";
		private bool zip64, closed;
		private int level = 6;
		private EntryHeader current;
		private Stream body, sink;
		private long dataStart;
		private static readonly byte[] EmptyBlock = { 3, 0 };
		private CountingStream counter;
		private Crc32Calculator crc;
		private EntryCipher cipher;
		private byte[] sharedSalt;

		public ZipStreamWriter(FileStreamOpener file, Compressor compressor, string encoding) : this(file.Stream, compressor, encoding) { }

		protected ZipStreamWriter(Stream output, Compressor compressor, string encoding) {
			this.output = output;
			this.compressor = compressor;
			this.encoding = encoding ?? "";
		}

		public void WriteInt64(long value) { startingOffset = value; }
		public void B() { position = startingOffset; }
		public void SetFirstFlag(bool value) { zip64 = value; }
		/// <summary>Whether the target is released by Finish (always).</summary>
		public void SetSecondFlag(bool value) { }
		public void WriteText(string value) { comment = value ?? ""; }
		public void WriteCount(int value) { level = value; }
		public void WriteInt32(int value) { Put(BitConverter.GetBytes(value)); }

		public void WriteRecord(EntryHeader header) {
			EndEntry();
			B0();
			current = header;
			header.Offset = position;
			header.Flags = 8 | (ErrorContext.fY(encoding) ? 0x800 : 0);
			bool aes = header.Encrypted && header.Algorithm != 0;
			if (header.Encrypted) header.Flags |= 1;
			byte[] name = ArchiveOptionsBase.NameEncoding(encoding).GetBytes(header.Name);
			byte[] extra = Extra(header, aes, false);
			BinaryWriter w = new BinaryWriter(new MemoryStream());
			w.Write(0x04034b50);
			w.Write((short)(header.Zip64 || zip64 ? 45 : header.Version));
			w.Write((short)header.Flags);
			w.Write((short)(aes ? 99 : header.Method));
			w.Write(TimeConverter.ToDos(header.Modified));
			w.Write(0);
			w.Write(header.Zip64 || zip64 ? -1 : 0);
			w.Write(header.Zip64 || zip64 ? -1 : 0);
			w.Write((short)name.Length);
			w.Write((short)extra.Length);
			w.Write(name);
			w.Write(extra);
			Put(((MemoryStream)w.BaseStream).ToArray());
			counter = new CountingStream(this);
			crc = new Crc32Calculator();
			cipher = null;
			if (header.Encrypted) {
				byte[] password = ErrorContext.fY(header.Encoding) ? ByteConverter.BV(header.Password) : ByteConverter.iR(header.Password, header.Encoding);
				if (aes) {
					byte[] salt = header.Salt;
					int saltLength = 4 + 4 * Math.Max(1, Math.Min(3, header.Algorithm));
					if (!header.UniqueKeys && sharedSalt != null && sharedSalt.Length == saltLength) salt = sharedSalt;
					if (salt == null || salt.Length != saltLength || IsZero(salt)) {
						salt = new byte[saltLength];
						RandomNumberGenerator.Create().GetBytes(salt);
					}
					if (!header.UniqueKeys) sharedSalt = salt;
					cipher = EntryCipher.Aes(password, salt, header.Algorithm, counter);
				} else {
					uint dos = TimeConverter.ToDos(header.Modified);
					// The sizes follow the data (flag 3), so readers check the time's high byte, not the CRC's.
					byte check = (byte)(dos >> 8);
					cipher = EntryCipher.Traditional(password, check, counter);
				}
			}
			sink = cipher != null ? (Stream)cipher : counter;
			dataStart = counter.Count;
			body = header.Method == 0 ? new NonClosingStream(sink) : compressor.Open(sink, header.Level < 0 ? level : header.Level);
		}

		public void Write(byte[] buffer, int offset, int count) {
			if (current == null || count <= 0) return;
			crc.xQ(buffer, offset, count);
			current.Size += count;
			body.Write(buffer, offset, count);
		}

		public void Flush() {
			EndEntry();
			output.Flush();
		}

		/// <summary>Ends the archive: the central directory, Zip64 records when needed, the comment.</summary>
		public void Close() {
			if (closed) return;
			EndEntry();
			B0();
			closed = true;
			long start = position;
			foreach (EntryHeader header in written) Put(Central(header));
			long size = position - start;
			bool big = zip64 || written.Count >= 0xFFFF || start > ArchiveLimits.D || size > ArchiveLimits.D;
			BinaryWriter w = new BinaryWriter(new MemoryStream());
			if (big) {
				long record = position;
				w.Write(0x06064b50); w.Write(44L); w.Write((short)45); w.Write((short)45); w.Write(0); w.Write(0);
				w.Write((long)written.Count); w.Write((long)written.Count); w.Write(size); w.Write(start);
				w.Write(0x07064b50); w.Write(0); w.Write(record); w.Write(1);
			}
			byte[] text = ArchiveOptionsBase.NameEncoding(encoding).GetBytes(comment);
			w.Write(0x06054b50); w.Write((short)0); w.Write((short)0);
			w.Write((short)Math.Min(written.Count, 0xFFFF)); w.Write((short)Math.Min(written.Count, 0xFFFF));
			w.Write(big ? -1 : (int)size); w.Write(big ? -1 : (int)start);
			w.Write((short)text.Length); w.Write(text);
			Put(((MemoryStream)w.BaseStream).ToArray());
			output.Flush();
		}

		public virtual void Finish() { output.Dispose(); }

		private bool started;
		private void B0() {
			if (started) return;
			started = true;
			if (position == 0) position = startingOffset;
		}

		private void EndEntry() {
			if (current == null) return;
			EntryHeader header = current;
			current = null;
			body.Dispose();
			// An empty deflated entry still holds one empty block.
			if (header.Method == 8 && counter.Count == dataStart && compressor is StoreCompressor) sink.Write(EmptyBlock, 0, EmptyBlock.Length);
			if (cipher != null) cipher.End();
			header.Crc = crc.bl();
			header.CompressedSize = counter.Count;
			bool big = header.Zip64 || zip64 || header.Size > ArchiveLimits.D || header.CompressedSize > ArchiveLimits.D;
			BinaryWriter w = new BinaryWriter(new MemoryStream());
			w.Write(0x08074b50);
			w.Write((uint)(header.Encrypted && header.Algorithm != 0 ? 0 : header.Crc));
			if (big) { w.Write(header.CompressedSize); w.Write(header.Size); }
			else { w.Write((uint)header.CompressedSize); w.Write((uint)header.Size); }
			Put(((MemoryStream)w.BaseStream).ToArray());
			header.Zip64 = big;
			written.Add(header);
		}

		private byte[] Central(EntryHeader header) {
			bool aes = header.Encrypted && header.Algorithm != 0;
			bool big = header.Zip64 || header.Offset > ArchiveLimits.D;
			byte[] name = ArchiveOptionsBase.NameEncoding(encoding).GetBytes(header.Name);
			byte[] text = ArchiveOptionsBase.NameEncoding(encoding).GetBytes(header.Comment);
			MemoryStream extraBytes = new MemoryStream();
			if (big) {
				BinaryWriter z = new BinaryWriter(extraBytes);
				z.Write((short)1); z.Write((short)24); z.Write(header.Size); z.Write(header.CompressedSize); z.Write(header.Offset);
			}
			byte[] rest = Extra(header, aes, true);
			extraBytes.Write(rest, 0, rest.Length);
			byte[] extra = extraBytes.ToArray();
			BinaryWriter w = new BinaryWriter(new MemoryStream());
			w.Write(0x02014b50);
			w.Write((short)(big ? 45 : 20));
			w.Write((short)(big ? 45 : header.Version));
			w.Write((short)header.Flags);
			w.Write((short)(aes ? 99 : header.Method));
			w.Write(TimeConverter.ToDos(header.Modified));
			w.Write((uint)(aes ? 0 : header.Crc));
			w.Write(big ? -1 : (int)header.CompressedSize);
			w.Write(big ? -1 : (int)header.Size);
			w.Write((short)name.Length);
			w.Write((short)extra.Length);
			w.Write((short)text.Length);
			w.Write((short)0);
			w.Write((short)(header.Text ? 1 : 0));
			w.Write(header.Attributes & 0xFF);
			w.Write(big ? -1 : (int)header.Offset);
			w.Write(name);
			w.Write(extra);
			w.Write(text);
			return ((MemoryStream)w.BaseStream).ToArray();
		}

		/// <summary>The extra fields of a header: its own (tt) and, for AES, the AE-2 field with the real method.</summary>
		private static byte[] Extra(EntryHeader header, bool aes, bool central) {
			MemoryStream bytes = new MemoryStream();
			if (header.Extra != null) bytes.Write(header.Extra, 0, header.Extra.Length);
			if (aes) {
				BinaryWriter w = new BinaryWriter(bytes);
				w.Write(unchecked((short)0x9901)); w.Write((short)7); w.Write((short)2); w.Write((byte)'A'); w.Write((byte)'E');
				w.Write((byte)Math.Max(1, Math.Min(3, header.Algorithm))); w.Write((short)header.Method);
			}
			return bytes.ToArray();
		}

		private static bool IsZero(byte[] bytes) {
			foreach (byte b in bytes) if (b != 0) return false;
			return true;
		}

		/// <summary>Bytes out to the target.</summary>
		protected internal virtual void Put(byte[] bytes, int offset, int count) {
			output.Write(bytes, offset, count);
			position += count;
		}

		private void Put(byte[] bytes) { Put(bytes, 0, bytes.Length); }

		/// <summary>Counts the bytes of an entry's data as they go out.</summary>
		private sealed class CountingStream : Stream {
			private readonly ZipStreamWriter writer;
			internal long Count;
			public CountingStream(ZipStreamWriter writer) { this.writer = writer; }
			public override void Write(byte[] buffer, int offset, int count) { Count += count; writer.Put(buffer, offset, count); }
			public override bool CanRead { get { return false; } }
			public override bool CanSeek { get { return false; } }
			public override bool CanWrite { get { return true; } }
			public override long Length { get { return Count; } }
			public override long Position { get { return Count; } set { throw new NotSupportedException(); } }
			public override void Flush() { }
			public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
			public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
			public override void SetLength(long value) { throw new NotSupportedException(); }
		}
	}

	/// <summary>
	/// The zip writer to a stream (the component's output stream, or a file written forward) that
	/// also hands every piece to the component's progress event (the callback), or only there when
	/// no stream is given.
	/// </summary>
	internal sealed class StreamArchiveWriter : ZipStreamWriter {
		private readonly ArchiveStream target;
		private readonly IArchiveCallback callback;

		public StreamArchiveWriter(ArchiveStream target, Compressor compressor, string encoding, IArchiveCallback callback)
			: base(target == null ? Stream.Null : target.t, compressor, encoding) {
			this.target = target;
			this.callback = callback;
		}

		protected internal override void Put(byte[] bytes, int offset, int count) {
			base.Put(bytes, offset, count);
			if (callback != null) callback.WriteBuffer(bytes, offset, count);
		}

		public override void Finish() { if (target != null) target.Finish(); }
	}

	/// <summary>A stream whose closing leaves the stream under it open.</summary>
	internal sealed class NonClosingStream : Stream {
		private readonly Stream inner;
		public NonClosingStream(Stream inner) { this.inner = inner; }
		public override void Write(byte[] buffer, int offset, int count) { inner.Write(buffer, offset, count); }
		public override int Read(byte[] buffer, int offset, int count) { return inner.Read(buffer, offset, count); }
		public override bool CanRead { get { return inner.CanRead; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return inner.CanWrite; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { inner.Flush(); }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
	}

	/// <summary>
	/// The encryption of an entry's data, or its decryption when reading: the traditional cipher
	/// (a 12-byte header ending in the check byte) or AES-CTR with a little-endian counter from 1,
	/// its salt and password check first and 10 bytes of HMAC-SHA1 last (End). Reading, a wrong
	/// password fails with code 105.
	/// </summary>
	internal sealed class EntryCipher : Stream {
		private readonly Stream inner;
		private readonly bool writing;
		private uint key0 = 0x12345678, key1 = 0x23456789, key2 = 0x34567890;
		private ICryptoTransform aes;
		private HMACSHA1 mac;
		private readonly byte[] counter = new byte[16], stream = new byte[16];
		private int used = 16;
		private long remaining = -1;

		private EntryCipher(Stream inner, bool writing) {
			this.inner = inner;
			this.writing = writing;
		}

		public static EntryCipher Traditional(byte[] password, byte check, Stream output) {
			EntryCipher cipher = new EntryCipher(output, true);
			cipher.Keys(password);
			byte[] head = new byte[12];
			RandomNumberGenerator.Create().GetBytes(head);
			head[11] = check;
			cipher.Write(head, 0, 12);
			return cipher;
		}

		public static EntryCipher Aes(byte[] password, byte[] salt, int strength, Stream output) {
			EntryCipher cipher = new EntryCipher(output, true);
			byte[] check = cipher.AesKeys(password, salt, strength);
			output.Write(salt, 0, salt.Length);
			output.Write(check, 0, 2);
			return cipher;
		}

		/// <summary>Reads a traditionally encrypted entry; the header's last byte must be the check byte (from the CRC or the time).</summary>
		public static EntryCipher OpenTraditional(byte[] password, byte crcCheck, byte timeCheck, Stream input) {
			EntryCipher cipher = new EntryCipher(input, false);
			cipher.Keys(password);
			byte[] head = new byte[12];
			if (ReadFully(cipher, head) < 12 || (head[11] != crcCheck && head[11] != timeCheck)) throw new ChecksumException(105, "The password is wrong.");
			return cipher;
		}

		/// <summary>Reads an AES entry of the given size (salt, check, data and code).</summary>
		public static EntryCipher OpenAes(byte[] password, int strength, long size, Stream input) {
			EntryCipher cipher = new EntryCipher(input, false);
			byte[] salt = new byte[4 + 4 * strength];
			byte[] check = new byte[2];
			ReadFully(input, salt);
			ReadFully(input, check);
			byte[] expected = cipher.AesKeys(password, salt, strength);
			if (expected[0] != check[0] || expected[1] != check[1]) throw new ChecksumException(105, "The password is wrong.");
			cipher.remaining = size - salt.Length - 2 - 10;
			return cipher;
		}

		private void Keys(byte[] password) { foreach (byte b in password) Update(b); }

		private void Update(byte plain) {
			key0 = Crc32Calculator.Next(key0, plain);
			key1 = (key1 + (key0 & 0xFF)) * 134775813 + 1;
			key2 = Crc32Calculator.Next(key2, (byte)(key1 >> 24));
		}

		private byte KeyByte() {
			uint temp = (key2 | 2) & 0xFFFF;
			return (byte)((temp * (temp ^ 1)) >> 8);
		}

		private byte[] AesKeys(byte[] password, byte[] salt, int strength) {
			int keyLength = 8 + 8 * strength;
			byte[] keys = new Rfc2898DeriveBytes(password, salt, 1000).GetBytes(keyLength * 2 + 2);
			byte[] key = new byte[keyLength], macKey = new byte[keyLength];
			Array.Copy(keys, 0, key, 0, keyLength);
			Array.Copy(keys, keyLength, macKey, 0, keyLength);
			System.Security.Cryptography.Aes algorithm = System.Security.Cryptography.Aes.Create();
			algorithm.Mode = CipherMode.ECB;
			algorithm.Padding = PaddingMode.None;
			aes = algorithm.CreateEncryptor(key, null);
			mac = new HMACSHA1(macKey);
			return new byte[] { keys[keyLength * 2], keys[keyLength * 2 + 1] };
		}

		private void Crypt(byte[] buffer, int offset, int count) {
			for (int i = offset; i < offset + count; i++) {
				if (used == 16) {
					for (int j = 0; j < 16 && ++counter[j] == 0; j++) { }
					aes.TransformBlock(counter, 0, 16, stream, 0);
					used = 0;
				}
				buffer[i] ^= stream[used++];
			}
		}

		public override void Write(byte[] buffer, int offset, int count) {
			byte[] data = new byte[count];
			Array.Copy(buffer, offset, data, 0, count);
			if (aes != null) {
				Crypt(data, 0, count);
				mac.TransformBlock(data, 0, count, null, 0);
			} else {
				for (int i = 0; i < count; i++) {
					byte plain = data[i];
					data[i] = (byte)(plain ^ KeyByte());
					Update(plain);
				}
			}
			inner.Write(data, 0, count);
		}

		public override int Read(byte[] buffer, int offset, int count) {
			if (remaining >= 0) count = (int)Math.Min(count, remaining);
			if (count == 0) {
				if (remaining == 0) {
					remaining = -2;
					byte[] code = new byte[10];
					ReadFully(inner, code);
					mac.TransformFinalBlock(EmptyBytes.bzn, 0, 0);
					for (int i = 0; i < 10; i++) if (code[i] != mac.Hash[i]) throw new ChecksumException(127, "The authentication code of the entry is incorrect.");
				}
				return 0;
			}
			int read = inner.Read(buffer, offset, count);
			if (aes != null) {
				mac.TransformBlock(buffer, offset, read, null, 0);
				Crypt(buffer, offset, read);
				remaining -= read;
			} else {
				for (int i = offset; i < offset + read; i++) {
					buffer[i] = (byte)(buffer[i] ^ KeyByte());
					Update(buffer[i]);
				}
			}
			return read;
		}

		/// <summary>Ends an AES entry with its authentication code.</summary>
		public void End() {
			if (!writing || mac == null) return;
			mac.TransformFinalBlock(EmptyBytes.bzn, 0, 0);
			inner.Write(mac.Hash, 0, 10);
		}

		internal static int ReadFully(Stream input, byte[] buffer) {
			int total = 0, read;
			while (total < buffer.Length && (read = input.Read(buffer, total, buffer.Length - total)) > 0) total += read;
			return total;
		}

		public override bool CanRead { get { return !writing; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return writing; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { inner.Flush(); }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
	}

	/// <summary>
	/// The archive read (a stream, bytes or a file): its headers from the central directory (W,
	/// cyh of them; c the archive comment), and q the data of an entry, decrypted with the password
	/// set (E) and decompressed, its CRC checked at the end. h releases the file between reads, R
	/// takes it again, m closes it. As the base of a chained writer, F is the writer it hands on
	/// to, a the starting offset still to pass on, r and i the places it is passed to.
	/// </summary>
	internal class ArchiveSaver {
		public int cyh;
		public string c = "";
		protected internal ZipStreamWriter F;
		protected internal long a;
		protected internal ArchivePosition r = new ArchivePosition(), i = new ArchivePosition();

		private readonly List<EntryHeader> headers = new List<EntryHeader>();
		private readonly string fileName;
		private readonly byte[] data;
		private readonly ArchiveStream source;
		private readonly string encoding;
		private Stream stream;
		private byte[] password = EmptyBytes.bzn;
		private bool platform;

		public ArchiveSaver() { }

		public ArchiveSaver(ArchiveStream source, string encoding, object callback, bool ignoreVersion) : this(encoding) {
			this.source = source;
			Read();
		}

		public ArchiveSaver(byte[] data, string encoding, object callback, bool ignoreVersion) : this(encoding) {
			this.data = data;
			Read();
		}

		public ArchiveSaver(string fileName, string encoding, object callback, bool ignoreVersion) : this(encoding) {
			this.fileName = fileName;
			Read();
		}

		private ArchiveSaver(string encoding) { this.encoding = encoding ?? ""; }

		/// <summary>Decompression through the platform's API (the framework's is always used).</summary>
		public void A(bool value) { platform = value; }
		public void E(byte[] value) { password = value ?? EmptyBytes.bzn; }
		public EntryHeader W(int index) { return headers[index]; }

		public void R() { Take(); }

		public void h() {
			if (source == null && stream != null) {
				stream.Dispose();
				stream = null;
			}
		}

		public void m() {
			if (stream != null && source == null) stream.Dispose();
			stream = null;
		}

		public virtual void Finish() { m(); }

		private Stream Take() {
			if (stream == null) {
				if (source != null) stream = source.t;
				else if (data != null) stream = new MemoryStream(data, false);
				else stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read);
			}
			return stream;
		}

		private void Read() {
			Stream input = Take();
			long length = input.Length;
			int tail = (int)Math.Min(length, 0xFFFF + 22);
			byte[] end = new byte[tail];
			input.Seek(length - tail, SeekOrigin.Begin);
			EntryCipher.ReadFully(input, end);
			int at = -1;
			for (int p = tail - 22; p >= 0; p--) {
				if (BitConverter.ToInt32(end, p) == 0x06054b50) { at = p; break; }
			}
			if (at < 0) throw new ChecksumException(120, "The file is not a zip archive.");
			long count = BitConverter.ToUInt16(end, at + 10);
			long start = BitConverter.ToUInt32(end, at + 16);
			int commentLength = BitConverter.ToUInt16(end, at + 20);
			Encoding names = ArchiveOptionsBase.NameEncoding(encoding);
			c = names.GetString(end, at + 22, Math.Min(commentLength, tail - at - 22));
			if (at >= 20 && BitConverter.ToInt32(end, at - 20) == 0x07064b50) {
				byte[] record = new byte[56];
				input.Seek(BitConverter.ToInt64(end, at - 12), SeekOrigin.Begin);
				EntryCipher.ReadFully(input, record);
				count = BitConverter.ToInt64(record, 32);
				start = BitConverter.ToInt64(record, 48);
			}
			input.Seek(start, SeekOrigin.Begin);
			BinaryReader reader = new BinaryReader(input);
			for (long n = 0; n < count; n++) {
				if (reader.ReadInt32() != 0x02014b50) throw new ChecksumException(120, "The central directory of the archive is damaged.");
				reader.ReadInt16();
				reader.ReadInt16();
				int flags = reader.ReadUInt16();
				int method = reader.ReadUInt16();
				uint dos = reader.ReadUInt32();
				long crc = reader.ReadUInt32();
				long compressed = reader.ReadUInt32();
				long size = reader.ReadUInt32();
				int nameLength = reader.ReadUInt16(), extraLength = reader.ReadUInt16(), textLength = reader.ReadUInt16();
				reader.ReadInt16();
				int internalAttributes = reader.ReadUInt16();
				int attributes = reader.ReadInt32();
				long offset = reader.ReadUInt32();
				byte[] name = reader.ReadBytes(nameLength);
				byte[] extra = reader.ReadBytes(extraLength);
				byte[] text = reader.ReadBytes(textLength);
				Encoding nameEncoding = (flags & 0x800) != 0 ? Encoding.UTF8 : names;
				EntryHeader header = new EntryHeader(nameEncoding.GetString(name));
				header.Flags = flags;
				header.Method = method;
				header.Modified = TimeConverter.FromDos(dos);
				header.Crc = crc;
				header.Attributes = attributes & 0xFF;
				header.Text = (internalAttributes & 1) != 0;
				header.Comment = nameEncoding.GetString(text);
				header.Encrypted = (flags & 1) != 0;
				for (int p = 0; p + 4 <= extra.Length; ) {
					int id = BitConverter.ToUInt16(extra, p), len = BitConverter.ToUInt16(extra, p + 2);
					int q = p + 4;
					if (id == 1) {
						if (size == 0xFFFFFFFF && q + 8 <= extra.Length) { size = BitConverter.ToInt64(extra, q); q += 8; }
						if (compressed == 0xFFFFFFFF && q + 8 <= extra.Length) { compressed = BitConverter.ToInt64(extra, q); q += 8; }
						if (offset == 0xFFFFFFFF && q + 8 <= extra.Length) offset = BitConverter.ToInt64(extra, q);
						header.Zip64 = true;
					} else if (id == 0x9901 && len >= 7) {
						header.Algorithm = extra[p + 8];
						header.Method = BitConverter.ToUInt16(extra, p + 9);
					}
					p += 4 + len;
				}
				header.Size = size;
				header.CompressedSize = compressed;
				header.Offset = offset;
				headers.Add(header);
			}
			cyh = headers.Count;
		}

		/// <summary>The data of an entry: decrypted, decompressed and checked against its CRC as it is read.</summary>
		public ArchiveStream q(int index) {
			EntryHeader header = headers[index];
			Stream input = Take();
			input.Seek(header.Offset, SeekOrigin.Begin);
			byte[] local = new byte[30];
			EntryCipher.ReadFully(input, local);
			if (BitConverter.ToInt32(local, 0) != 0x04034b50) throw new ChecksumException(120, "The local header of " + header.Name + " is damaged.");
			input.Seek(header.Offset + 30 + BitConverter.ToUInt16(local, 26) + BitConverter.ToUInt16(local, 28), SeekOrigin.Begin);
			byte[] raw = new byte[header.CompressedSize];
			EntryCipher.ReadFully(input, raw);
			Stream body = new MemoryStream(raw, false);
			if (header.Encrypted) {
				if (password.Length == 0) throw new ChecksumException(105, "A password is required to extract " + header.Name + ".");
				if (header.Algorithm != 0) body = EntryCipher.OpenAes(password, header.Algorithm, header.CompressedSize, body);
				else body = EntryCipher.OpenTraditional(password, (byte)(header.Crc >> 24), (byte)(BitConverter.ToUInt32(local, 10) >> 8), body);
			}
			switch (header.Method) {
				case 0: break;
				case 8: body = new DeflateStream(body, CompressionMode.Decompress); break;
				case 12: body = new CBZip2InputStream(body); break;
				default: throw new ChecksumException(111, "Compression method " + header.Method + " is not supported.");
			}
			return new Crc32VerifyingStream(new ArchiveStream(body), header.Encrypted && header.Algorithm != 0 ? 0 : header.Crc);
		}
	}

	/// <summary>
	/// The data read through a stream (x) with its CRC-32 counted (i): r is the CRC it must have
	/// (0: none given), checked by Finish; when the data carries a trailer (a CRC and a size after
	/// it, HeaderSize bytes), O reads it and VerifyChecksum checks it at the end. V tells Finish
	/// ran, cvc that it finishes x too.
	/// </summary>
	internal abstract class ChecksumStreamBase : ArchiveStream {
		protected internal static int HeaderSize;
		protected internal ArchiveStream x;
		protected internal Crc32Calculator i = new Crc32Calculator();
		protected internal int r;
		protected internal bool V;
		protected internal bool cvc = true;
		protected internal bool hasTrailer;

		public override int xf(byte[] buffer, int offset, int count) {
			int read = x.xf(buffer, offset, count);
			if (read > 0) i.xQ(buffer, offset, read);
			else if (read == -1 && hasTrailer) VerifyChecksum();
			return read;
		}

		/// <summary>The next bytes after the data (a trailer of that many bytes).</summary>
		protected internal byte[] O(int count) {
			byte[] bytes = new byte[count];
			int total = 0, read;
			while (total < count && (read = x.xf(bytes, total, count - total)) > 0) total += read;
			return bytes;
		}

		/// <summary>A little-endian number of that many bytes.</summary>
		protected internal static long E(byte[] bytes, int offset, int count) {
			long value = 0;
			for (int n = count - 1; n >= 0; n--) value = (value << 8) | bytes[offset + n];
			return value;
		}

		protected internal virtual void VerifyChecksum() { }

		public override void Finish() {
			if (V) return;
			V = true;
			if (cvc) x.Finish();
		}

		public override void lS() { Finish(); }
	}
}

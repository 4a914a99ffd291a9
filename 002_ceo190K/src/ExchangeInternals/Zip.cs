using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The ZIP component the JAR writer JarWriter runs on, over System.IO.Compression: O holds the entries, ld writes them
	/// into the archive file, lM reads the entry list of the archive file, wl extracts one entry of the archive read.
	/// </summary>
	internal class ZipComponent {
		/// <summary>The entries (ZipEntry), added through lX.</summary>
		protected internal ObjectList O = new ObjectList();
		/// <summary>What the component does now: 0 idle, 1 reading the archive, 2 writing it.</summary>
		protected internal int chh;
		/// <summary>Set to stop: no further entry is written or extracted.</summary>
		protected internal bool chi;
		/// <summary>The listener told of each entry written or extracted.</summary>
		protected internal IZipListener chn;
		/// <summary>The archive read by lM.</summary>
		protected internal ZipArchiveReader a;
		/// <summary>The archive file.</summary>
		public string ArchiveFile = "";
		/// <summary>The folder that entries read from the archive are extracted into.</summary>
		public string ExtractToPath = "";
		private string charset = "";

		/// <summary>The owner and the context it runs in (the listener is taken by the subclass).</summary>
		public ZipComponent(object owner, object context) { }

		/// <summary>The encoding of the entry names ("" for the archive's own).</summary>
		protected internal void p(string value) { charset = Y(value); }

		/// <summary>Fails with a coded error.</summary>
		protected internal void p(int code, string message) {
			throw new OperationException(code.ToString(System.Globalization.CultureInfo.InvariantCulture), message);
		}

		/// <summary>A property value: null is "".</summary>
		protected internal string Y(string value) { return value ?? ""; }

		/// <summary>Whether the component is reading or writing an archive.</summary>
		protected internal bool u() { return chh != 0; }

		/// <summary>Adds a new entry.</summary>
		protected internal virtual void lX() { O.Add(new ZipEntry()); }

		/// <summary>An I/O failure as the component's error.</summary>
		protected internal void C(IOException ex) { throw new WrappedOperationException(ex); }

		/// <summary>Tells the listener an entry starts; it may set skip[0] to pass over it.</summary>
		protected internal void A(int index, bool[] skip) {
			if (chn != null) chn.A(index, skip);
		}

		/// <summary>Tells the listener an entry is done.</summary>
		protected internal void B(int index) {
			if (chn != null) chn.B(index);
		}

		private Encoding NameEncoding() {
			return charset.Length == 0 ? null : Encoding.GetEncoding(charset);
		}

		/// <summary>Writes every entry into the archive file.</summary>
		public virtual void ld() {
			if (u()) p(125, "Component is busy.");
			if (ArchiveFile.Length == 0) p(119, "A valid archive filename must be specified.");
			chh = 2;
			try {
				using (ZipArchiveWriter output = new ZipArchiveWriter(new FileStream(ArchiveFile, FileMode.Create, FileAccess.ReadWrite), NameEncoding())) {
					for (int index = 0; index < O.Size() && !chi; index++) {
						Ft(index, output);
					}
				}
			} catch (IOException ex) {
				C(ex);
			} finally {
				chh = 0;
			}
		}

		/// <summary>Writes one entry: a folder (attribute 16) as its name, else the content of its file.</summary>
		protected internal virtual void Ft(int index, ZipArchiveWriter output) {
			ZipEntry entry = (ZipEntry)O.Get(index);
			bool[] skip = new bool[1];
			A(index, skip);
			if (skip[0]) return;
			ZipEntryHeader header = new ZipEntryHeader(entry.GetName());
			header.SetMethod(8);
			header.SetAttributes(entry.a);
			bool folder = (entry.a & 16) != 0 || entry.GetName().EndsWith("/", StringComparison.Ordinal);
			if (!folder && File.Exists(entry.GetFile())) {
				header.time = File.GetLastWriteTime(entry.GetFile());
			} else {
				header.DateNow();
			}
			output.BeginEntry(header);
			if (!folder) {
				byte[] content = File.ReadAllBytes(entry.GetFile());
				output.Write(content, 0, content.Length);
			}
			output.EndEntry();
			B(index);
		}

		/// <summary>Reads the entry list of the archive file; each entry's file is its name under ExtractToPath.</summary>
		public virtual void lM() {
			if (u()) p(125, "Component is busy.");
			if (ArchiveFile.Length == 0) p(119, "A valid archive filename must be specified.");
			chh = 1;
			try {
				if (a != null) a.Dispose();
				a = new ZipArchiveReader(ArchiveFile, NameEncoding());
				O.Clear();
				for (int index = 0; index < a.Count(); index++) {
					ZipEntryHeader header = a.GetHeader(index);
					lX();
					ZipEntry entry = (ZipEntry)O.Get(index);
					entry.SetName(header.name);
					entry.SetFile(Path.Combine(ExtractToPath, header.name.TrimStart('/')));
					entry.SetAttributes(header.attributes);
				}
			} catch (IOException ex) {
				O.Clear();
				C(ex);
			} finally {
				chh = 0;
			}
		}

		/// <summary>Extracts one entry of the archive read: a folder is created, a file written.</summary>
		protected internal virtual void wl(int index) {
			ZipEntry entry = (ZipEntry)O.Get(index);
			try {
				if ((entry.a & 16) != 0 || entry.GetName().EndsWith("/", StringComparison.Ordinal)) {
					Directory.CreateDirectory(entry.GetFile());
				} else {
					k(entry.GetFile(), entry.GetName(), a.OpenEntry(index), a.GetHeader(index).GetTime(), index);
				}
			} catch (IOException ex) {
				C(ex);
			}
		}

		/// <summary>Writes the data of an entry (name) to a file (path) with its time; false when the listener skips it.</summary>
		protected internal bool k(string path, string name, Stream data, DateTime time, int index) {
			using (data) {
				bool[] skip = new bool[1];
				A(index, skip);
				if (skip[0] || chi) return false;
				string folder = Path.GetDirectoryName(path);
				if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
				using (FileStream file = new FileStream(path, FileMode.Create, FileAccess.Write)) {
					data.CopyTo(file);
				}
				File.SetLastWriteTime(path, time);
				B(index);
				return true;
			}
		}

		/// <summary>Back to the settings of a new component: no entries, no archive read.</summary>
		public virtual void ls() {
			if (a != null) a.Dispose();
			a = null;
			O.Clear();
			chi = false;
			chh = 0;
			charset = "";
			ArchiveFile = "";
			ExtractToPath = "";
		}
	}

	/// <summary>The listener of a ZIP component: A when an entry starts (skip[0] passes over it), B when it is done.</summary>
	internal interface IZipListener {
		void A(int index, bool[] skip);
		void B(int index);
	}

	/// <summary>An entry of a ZIP component: its name in the archive, its file on disk and its attributes (16 a folder).</summary>
	internal class ZipEntry {
		private string name = "";
		private string file = "";
		internal int a;
		internal string comment = "";

		public string GetName() { return name; }
		public void SetName(string value) { name = value ?? ""; }
		/// <summary>The file the entry is written from or extracted to.</summary>
		public string GetFile() { return file; }
		public void SetFile(string value) { file = value ?? ""; }
		public void SetAttributes(int value) { a = value; }
		/// <summary>The entry's comment, kept with it (System.IO.Compression writes none).</summary>
		public void SetComment(string value) { comment = value ?? ""; }
	}

	/// <summary>The header of an entry written or read: name, method (8 deflated, 0 stored), time, attributes, extra field.</summary>
	internal class ZipEntryHeader {
		internal string name;
		internal int method = 8;
		internal DateTime time = DateTime.Now;
		internal int attributes;
		/// <summary>The extra field (System.IO.Compression writes none; it stays with the header).</summary>
		internal byte[] extra = new byte[0];

		public ZipEntryHeader(string name) { this.name = name; }
		public void SetExtra(byte[] value) { extra = value ?? new byte[0]; }
		public void SetMethod(int value) { method = value; }
		/// <summary>Dates the entry now.</summary>
		public void DateNow() { time = DateTime.Now; }
		public void SetAttributes(int value) { attributes = value; }
		public DateTime GetTime() { return time; }
	}

	/// <summary>Writes entries into a ZIP archive: BeginEntry starts one, Write writes its data, EndEntry ends it.</summary>
	internal sealed class ZipArchiveWriter : IDisposable {
		private readonly ZipArchive archive;
		private Stream current;

		public ZipArchiveWriter(Stream output, Encoding names) {
			archive = new ZipArchive(output, ZipArchiveMode.Create, false, names);
		}

		public void BeginEntry(ZipEntryHeader header) {
			EndEntry();
			ZipArchiveEntry entry = archive.CreateEntry(header.name, header.method == 0 ? CompressionLevel.NoCompression : CompressionLevel.Optimal);
			entry.LastWriteTime = header.time;
			entry.ExternalAttributes = header.attributes;
			current = entry.Open();
		}

		public void Write(byte[] buffer, int offset, int count) { current.Write(buffer, offset, count); }

		public void EndEntry() {
			if (current != null) current.Dispose();
			current = null;
		}

		public void Dispose() {
			EndEntry();
			archive.Dispose();
		}
	}

	/// <summary>Reads a ZIP archive: Count counts the entries, GetHeader gives one's header, OpenEntry opens its data.</summary>
	internal sealed class ZipArchiveReader : IDisposable {
		private readonly ZipArchive archive;

		public ZipArchiveReader(string file, Encoding names) {
			archive = new ZipArchive(new FileStream(file, FileMode.Open, FileAccess.Read), ZipArchiveMode.Read, false, names);
		}

		public int Count() { return archive.Entries.Count; }

		public ZipEntryHeader GetHeader(int index) {
			ZipArchiveEntry entry = archive.Entries[index];
			ZipEntryHeader header = new ZipEntryHeader(entry.FullName);
			header.time = entry.LastWriteTime.LocalDateTime;
			header.attributes = entry.ExternalAttributes;
			return header;
		}

		public Stream OpenEntry(int index) { return archive.Entries[index].Open(); }

		public void Dispose() { archive.Dispose(); }
	}
}

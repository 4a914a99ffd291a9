using System;
using System.IO;

namespace ODataProvider
{
	/// <summary>
	/// The byte stream the protocol components read and write through: a memory stream, or the
	/// file or array stream a subclass opens.
	/// </summary>
	internal class ByteStream : IDisposable
	{
		protected internal Stream stream;

		public ByteStream() { this.stream = new MemoryStream(); }

		public ByteStream(Stream stream) { this.stream = stream; }

		/// <summary>Reads up to count bytes; the number read, -1 at the end (as the component readers test it: BoundaryStream).</summary>
		public int gC(byte[] buffer, int offset, int count)
		{
			int read = this.stream.Read(buffer, offset, count);
			return read == 0 && count > 0 ? -1 : read;
		}

		/// <summary>Reads up to count bytes; the number read, 0 at the end.</summary>
		public virtual int ReadBuffer(byte[] buffer, int offset, int count) { return this.gC(buffer, offset, count); }

		/// <summary>Reads into the whole buffer; the number read.</summary>
		public virtual int Read(byte[] buffer) { return this.ReadBuffer(buffer, 0, buffer.Length); }

		/// <summary>Reads into the whole buffer; the number read.</summary>
		public int MJ(byte[] buffer) { return this.Read(buffer); }

		/// <summary>Reads a byte, -1 at the end.</summary>
		public virtual int ReadByte() { return this.stream.ReadByte(); }

		/// <summary>Writes count bytes.</summary>
		public void gI(byte[] buffer, int offset, int count) { this.stream.Write(buffer, offset, count); }

		/// <summary>The position.</summary>
		public int MU() { return (int)this.stream.Position; }

		/// <summary>Skips count bytes (back when negative, on a stream that can seek); the number skipped.</summary>
		public virtual long Seek(long count)
		{
			if (this.stream.CanSeek)
			{
				long from = this.stream.Position;
				this.stream.Position = Math.Max(0, Math.Min(this.stream.Length, from + count));
				return this.stream.Position - from;
			}
			long skipped = 0;
			byte[] buffer = new byte[4096];
			while (skipped < count)
			{
				int read = this.stream.Read(buffer, 0, (int)Math.Min(buffer.Length, count - skipped));
				if (read <= 0) break;
				skipped += read;
			}
			return skipped;
		}

		/// <summary>The bytes of a memory stream.</summary>
		protected byte[] ToArray()
		{
			MemoryStream memory = this.stream as MemoryStream;
			return memory != null ? memory.ToArray() : MimeContext.EmptyBytes;
		}

		/// <summary>Closes the stream.</summary>
		/// <summary>Writes out what is buffered.</summary>
		public virtual void ML() { this.stream.Flush(); }

		public void ME() { this.Close(); }

		/// <summary>Closes the stream.</summary>
		public virtual void Close() { this.stream.Close(); }

		public void Dispose() { this.Close(); }
	}

	/// <summary>A file by its path.</summary>
	internal sealed class FileProbe
	{
		private string path;

		public FileProbe(string path) { this.path = path; }

		/// <summary>Creates a new empty temporary file in the folder (the system's when none is given).</summary>
		public static FileProbe a(string path)
		{
			string folder = string.IsNullOrEmpty(path) ? Path.GetTempPath() : path;
			string file = Path.Combine(folder, Path.GetRandomFileName());
			File.Create(file).Close();
			return new FileProbe(file);
		}

		/// <summary>The path of the file.</summary>
		public string W() { return this.path; }

		/// <summary>Opens a file.</summary>
		public static Stream Open(string path, FileMode mode, FileAccess access, FileShare share) { return new FileStream(path, mode, access, share); }

		/// <summary>The path as given.</summary>
		public string GetPath() { return this.path; }

		/// <summary>The full path.</summary>
		public string GetFullPath() { return Path.GetFullPath(this.path); }

		/// <summary>The length in bytes.</summary>
		public long q() { return new FileInfo(this.path).Length; }

		/// <summary>Whether the file exists.</summary>
		public bool Y() { return File.Exists(this.path); }

		/// <summary>Deletes the file.</summary>
		public void V() { File.Delete(this.path); }
	}

	/// <summary>Array copy in the components' form.</summary>
	internal static class ArrayCopy
	{
		public static void e(Array source, int sourceIndex, Array target, int targetIndex, int length) { Array.Copy(source, sourceIndex, target, targetIndex, length); }
	}
}

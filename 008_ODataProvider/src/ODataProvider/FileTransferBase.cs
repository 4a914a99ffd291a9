using System;

namespace ODataProvider
{
	/// <summary>
	/// The base of the HTTP transfers: the progress of the request (0) and the response (1), the
	/// file operations a document client overrides, and header lookup.
	/// </summary>
	internal class FileTransferBase : MimeEntity
	{
		/// <summary>The progress of the request (0) and of the response (1).</summary>
		protected internal TransferProgress[] R = new TransferProgress[] { new TransferProgress(), new TransferProgress() };

		/// <summary>The stream an upload reads from (eao) or a download writes to (eal), when given.</summary>
		protected internal ByteStream eao;
		protected internal ByteStream eal;

		/// <summary>The local file an upload reads from.</summary>
		protected internal string uploadFile = "";

		/// <summary>Sets the local file an upload reads from.</summary>
		public void s(string path) { this.uploadFile = path ?? ""; }

		public FileTransferBase() { }

		public FileTransferBase(object owner, object options) : base(owner, options) { }

		/// <summary>The value of the named header in a block of "Name: value" lines, "" when absent.</summary>
		public static string a(string headers, string name)
		{
			foreach (string line in (headers ?? "").Split(new string[] { "\r\n", "\n" }, StringSplitOptions.None))
			{
				int colon = line.IndexOf(':');
				if (colon > 0 && string.Equals(line.Substring(0, colon).Trim(), name, StringComparison.OrdinalIgnoreCase))
				{
					return line.Substring(colon + 1).Trim();
				}
			}
			return "";
		}

		/// <summary>Deletes a document on the server; a transfer without documents has none.</summary>
		public virtual void DeleteDocument(string remoteName) { throw new DirectoryException(909, "Not supported."); }

		/// <summary>Downloads a document from the server; a transfer without documents has none.</summary>
		public virtual void DownloadFile(string remoteName) { throw new DirectoryException(909, "Not supported."); }

		/// <summary>A block of a transfer arrived (index 0 request, 1 response).</summary>
		public virtual void OnDataBlock(int index, long position, int percent, byte[] data) { }
	}

	/// <summary>How far a transfer has got.</summary>
	internal sealed class TransferProgress
	{
		/// <summary>The length of the whole transfer, -1 when unknown.</summary>
		public long Total = -1;

		/// <summary>The percentage done at the position.</summary>
		public int a(long position) { return this.Total > 0 ? (int)(position * 100 / this.Total) : 0; }
	}
}

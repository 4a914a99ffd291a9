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

		/// <summary>
		/// The streams of a transfer, when given: the list item client uploads from eao; the
		/// document client downloads into eao and uploads from eal.
		/// </summary>
		protected internal ByteStream eao;
		protected internal ByteStream eal;

		/// <summary>The local file of a transfer: a list item upload reads it, a document download writes it.</summary>
		protected internal string uploadFile = "";

		/// <summary>The local file sent after the body of a POST (a document upload over RPC).</summary>
		protected internal string attachedFile = "";

		/// <summary>Whether the streams are closed when a transfer ends.</summary>
		protected internal bool dyq;

		/// <summary>Sets the local file of a transfer.</summary>
		public void s(string path) { this.uploadFile = path ?? ""; }

		/// <summary>Sets the local file sent after the body of a POST.</summary>
		public void b(string path) { this.attachedFile = path ?? ""; }

		/// <summary>Sets the stream an upload reads from (eal).</summary>
		public void j(ByteStream stream) { this.eal = stream; }

		/// <summary>Sets the stream a download writes to (eao).</summary>
		public void N(ByteStream stream) { this.eao = stream; }

		/// <summary>Whether action 1 downloads (a GET into the stream or the local file) rather than uploads.</summary>
		protected virtual bool Downloads() { return false; }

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

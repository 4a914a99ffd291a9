using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The HTTP base of the Drive client of the other component version (DriveFileClient): the URL
	/// (Ew), the method (Ek: 1 GET, 2 POST, 5 PUT, 6 DELETE; tM names another), the content type
	/// (EX, lm), other header lines (tU, co), the body as bytes (I, v), a file (K) or a stream (R),
	/// the response saved to a file (C) or a stream (A, y; R() gives it) or kept (cg), its status
	/// line (cQ) and header lines (cr), the timeout (tH, cb), a limit on the bytes taken (tk), the
	/// raw request and response kept when asked (KN, lX; J and dsy hold the request). A status
	/// outside 2xx throws with the status (ComponentException, its code the status).
	/// </summary>
	internal class DriveClientBase : ApiClientBase {
		private string url = "";
		private string methodOverride = "";
		private string contentType = "";
		private string otherHeaders = "";
		private byte[] body;
		private string uploadFile = "";
		private IStream uploadStream;
		private string downloadFile = "";
		private ByteSink downloadStream;
		private int timeout = 60;
		private long limit;
		private bool keepRaw;
		private bool closeStreams = true;
		private volatile bool interrupted;
		private string statusLine = "";
		private string responseHeaders = "";
		private byte[] responseBody = new byte[0];

		/// <summary>The request's header bytes and body, kept for the raw request.</summary>
		protected internal byte[] J;
		protected internal readonly ByteBuffer dsy = new ByteBuffer();

		public DriveClientBase(object owner, object context) : base(owner) { }

		public virtual void OnError(int code, string message) { }
		public virtual void OnWarning(int code, string message) { }
		public virtual void OnStart(int direction) { }
		public virtual void OnStatus(int code, string message) { }
		public virtual void OnMessage(string name, string value) { }
		public virtual void OnFileEvent(string a, string b, string c, string d, string e, bool f) { }
		public virtual void OnUrl(string value) { }
		public virtual void OnBytes(byte[] data, string a, string b, string c, bool[] d) { }
		public virtual void OnProgressPercent(int percent) { }
		public virtual void OnNamedValue(string name, int code, string value) { }
		public virtual void OnDataChunk(int direction, long offset, int length, byte[] data) { }

		/// <summary>Forgets the request and the response.</summary>
		public virtual void ResetTransfer() {
			url = methodOverride = otherHeaders = uploadFile = downloadFile = statusLine = responseHeaders = "";
			body = null; uploadStream = null; downloadStream = null; responseBody = new byte[0]; J = null; dsy.g(); interrupted = false;
		}

		/// <summary>The component's settings: Timeout, TransferredRequest (the raw request and response kept) and CloseStreamAfterTransfer; others go to the component base.</summary>
		protected internal virtual string ResolveSetting(RequestArguments args) {
			if (args.p("Timeout")) { if (args.O()) return "" + timeout; timeout = args.C(); return ""; }
			if (args.p("TransferredRequest")) { if (args.O()) return keepRaw ? "on" : "off"; keepRaw = ErrorContext.EqualsIC(args.I(), "on") || args.L(); return ""; }
			if (args.p("CloseStreamAfterTransfer")) { if (args.O()) return "" + closeStreams; closeStreams = args.L(); return ""; }
			return ApplySetting(args);
		}

		/// <summary>Applies a setting name=value, or gives a setting's value.</summary>
		public string Config(string setting) { return ResolveSetting(new RequestArguments(setting)); }

		protected internal void Ew(string value) { url = value ?? ""; }
		protected internal void tM(string value) { methodOverride = value ?? ""; }
		protected internal void EX(string value) { contentType = value ?? ""; }
		protected internal string lm() { return contentType; }
		protected internal void tU(string value) { otherHeaders = value ?? ""; }
		protected internal string co() { return otherHeaders; }
		protected internal void I(byte[] data, int offset, int count) {
			body = new byte[count];
			Array.Copy(data, offset, body, 0, count);
		}
		protected internal void v(byte[] data) { body = data; uploadStream = null; }
		protected internal void K(string path) { uploadFile = path ?? ""; }
		protected internal void R(IStream stream) { uploadStream = stream; }
		protected internal void C(string path) { downloadFile = path ?? ""; }
		protected internal void A(ByteSink target) { downloadStream = target; }
		protected internal void y(ByteSink target) { downloadStream = target; }
		protected internal ByteSink R() { return downloadStream; }
		protected internal void tH(int seconds) { timeout = seconds; }
		protected internal int cb() { return timeout; }
		protected internal void tk(long bytes) { limit = bytes; }
		protected internal void KN(bool value) { keepRaw = value; }
		protected internal bool lX() { return keepRaw; }
		protected internal bool TC() { return closeStreams; }
		/// <summary>Resumes writing the download file at its end (a resumed download) or starts it anew.</summary>
		protected internal void B(bool append) { appendDownload = append; }
		private bool appendDownload;
		protected internal void rx() { interrupted = true; }
		protected internal string cQ() { return statusLine; }
		protected internal string cr() { return responseHeaders; }
		protected internal byte[] cg() { return responseBody; }

		/// <summary>Compares texts: n without case, B with it (0 when equal).</summary>
		protected internal static int n(string a, string b) { return string.Compare(a, b, StringComparison.OrdinalIgnoreCase); }
		protected internal static int B(string a, string b) { return string.CompareOrdinal(a, b); }

		/// <summary>Sends the request and takes the response.</summary>
		protected internal void Ek(int method) {
			string verb = methodOverride.Length > 0 ? methodOverride : method == 2 ? "POST" : method == 5 ? "PUT" : method == 6 ? "DELETE" : "GET";
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
			request.Method = verb;
			request.Timeout = timeout > 0 ? timeout * 1000 : System.Threading.Timeout.Infinite;
			request.AllowAutoRedirect = false;
			StringBuilder header = new StringBuilder(verb + " " + url + " HTTP/1.1\r\n");
			foreach (string line in otherHeaders.Split(new string[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)) {
				int colon = line.IndexOf(':');
				if (colon <= 0) continue;
				string name = line.Substring(0, colon).Trim(), value = line.Substring(colon + 1).Trim();
				if (n(name, "Content-Length") == 0) continue;
				if (n(name, "Range") == 0) AddRange(request, value);
				else if (n(name, "Content-Type") == 0) contentType = value;
				else request.Headers[name] = value;
				header.Append(line).Append("\r\n");
			}
			byte[] data = body;
			if (data == null && uploadFile.Length > 0) data = File.ReadAllBytes(uploadFile);
			if (data == null && uploadStream != null) {
				MemoryStream all = new MemoryStream();
				byte[] chunk = new byte[65536];
				for (int read; (read = uploadStream.ro(chunk)) > 0; ) all.Write(chunk, 0, read);
				data = all.ToArray();
			}
			dsy.g();
			if (data != null && (data.Length > 0 || verb != "GET")) {
				if (contentType.Length > 0) request.ContentType = contentType;
				request.ContentLength = data.Length;
				header.Append("Content-Type: " + contentType + "\r\nContent-Length: " + data.Length + "\r\n");
				using (Stream stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
				if (keepRaw) dsy.F(data);
			}
			J = keepRaw ? Encoding.UTF8.GetBytes(header.Append("\r\n").ToString()) : null;
			OnStart(data != null ? 1 : 0);
			HttpWebResponse response;
			try {
				response = (HttpWebResponse)request.GetResponse();
			} catch (WebException e) {
				response = e.Response as HttpWebResponse;
				if (response == null) throw new ComponentException(e, 301, e.Message);
			}
			using (response) {
				int status = (int)response.StatusCode;
				statusLine = "HTTP/" + response.ProtocolVersion + " " + status + " " + response.StatusDescription;
				StringBuilder headers = new StringBuilder();
				foreach (string name in response.Headers.AllKeys) headers.Append(name).Append(": ").Append(response.Headers[name]).Append("\r\n");
				responseHeaders = headers.ToString();
				OnStatus(status, statusLine);
				bool success = status >= 200 && status < 300;
				using (Stream stream = response.GetResponseStream()) Receive(stream, success);
				if (!success) throw new ComponentException(status, statusLine);
			}
		}

		private static void AddRange(HttpWebRequest request, string value) {
			string range = value.StartsWith("bytes=") ? value.Substring(6) : value;
			int dash = range.IndexOf('-');
			long from;
			if (dash > 0 && long.TryParse(range.Substring(0, dash), out from)) request.AddRange(from);
		}

		/// <summary>The body goes to the download file or stream (a successful response), else it is kept; so much as the limit allows.</summary>
		private void Receive(Stream stream, bool success) {
			MemoryStream kept = new MemoryStream();
			FileStream file = success && downloadFile.Length > 0 ? new FileStream(downloadFile, appendDownload ? FileMode.Append : FileMode.Create, FileAccess.Write) : null;
			ByteSink sink = success && file == null ? downloadStream : null;
			try {
				byte[] chunk = new byte[65536];
				long taken = 0;
				for (int read; (read = stream.Read(chunk, 0, chunk.Length)) > 0; ) {
					if (interrupted) throw new ComponentException(302, "The transfer was interrupted.");
					if (limit > 0 && taken + read > limit) read = (int)(limit - taken);
					if (file != null) file.Write(chunk, 0, read);
					else if (sink != null) sink.WriteRange(chunk, 0, read);
					else kept.Write(chunk, 0, read);
					OnDataChunk(1, taken, read, null);
					taken += read;
					if (limit > 0 && taken >= limit) break;
				}
			} finally {
				if (file != null) file.Close();
			}
			responseBody = kept.ToArray();
		}
	}

	/// <summary>A local file: O whether it exists, g its length, d its path, E deletes it; LocalFile.O(folder) makes a new temporary file there.</summary>
	internal sealed class LocalFile {
		private readonly string path;
		public LocalFile(string path) { this.path = path ?? ""; }
		public bool O() { return File.Exists(path); }
		public long g() { return new FileInfo(path).Length; }
		public string d() { return path; }
		public void E() { if (File.Exists(path)) File.Delete(path); }
		public static LocalFile O(string folder) {
			string dir = ErrorContext.fY(folder) ? Path.GetTempPath() : folder;
			string file = Path.Combine(dir, Path.GetRandomFileName());
			File.WriteAllBytes(file, new byte[0]);
			return new LocalFile(file);
		}
	}

	/// <summary>Splits text at any of the separator characters: K whether a token is left, R the next; L(true) passes over empty tokens.</summary>
	internal sealed class StringTokenizer {
		private readonly string[] tokens;
		private int next;
		private bool skipEmpty;
		public StringTokenizer(string text, string separators, bool returnSeparators) { tokens = (text ?? "").Split((separators ?? "").ToCharArray()); }
		public void L(bool value) { skipEmpty = value; }
		public bool K() {
			while (skipEmpty && next < tokens.Length && tokens[next].Length == 0) next++;
			return next < tokens.Length;
		}
		public string R() { K(); return tokens[next++]; }
	}

	/// <summary>Whether bytes start with a byte order mark.</summary>
	internal static class BomMatcher {
		public static bool I(byte[] data, byte[] bom) {
			if (data == null || data.Length < bom.Length) return false;
			for (int i = 0; i < bom.Length; i++) if (data[i] != bom[i]) return false;
			return true;
		}
	}

	/// <summary>The transform engine of a key given as hex (the Drive client's name of DigestEngine; q its option).</summary>
	internal sealed class Deflater : DigestEngine {
		public Deflater(object owner, object context) : base(owner, context) { }
		public void q(bool value) { }
	}

	/// <summary>
	/// The crypto component under the Drive client's names: W the input bytes, B the input file, v the
	/// output file, OU the output stream, OT whether it is closed after, Oa overwrite, d the
	/// algorithm, Ol the password, O the IV, p the key; Eq encrypts, EE decrypts, C the output bytes.
	/// </summary>
	internal sealed class HttpRequestWriter : SymmetricCryptoProcessor {
		public HttpRequestWriter(object listener, object owner) : base(listener, owner, 0) { }
		public void W(byte[] data) { SetInputData(data); }
		public void B(string path) { SetInputFile(path); }
		public void v(string path) { SetOutputFile(path); }
		public void OU(IStream stream) { SetOutputStream(stream); }
		public void OT(bool close) { ApplySetting(new RequestArguments("CloseOutputStreamAfterProcessing=" + close)); }
		public void Oa(bool value) { SetOverwrite(value); }
		public void d(int algorithm) { SetAlgorithmId(algorithm); InitializeAlgorithm(); }
		public void Ol(string password) { SetKeyPassword(password); }
		public void O(byte[] iv) { SetIv(iv); }
		public void p(byte[] key) { SetKey(key); }
		public void Eq() { Encrypt(); }
		public void EE() { Decrypt(); }
		public byte[] C() { return GetOutputBytes(); }
	}

	/// <summary>A decrypting transform of one of the Drive client's algorithms (CBC by default) with its key and IV.</summary>
	internal abstract class SymmetricDecryptor : ICryptoTransform {
		private readonly ICryptoTransform inner;

		protected SymmetricDecryptor(string algorithm, byte[] key, byte[] iv, CipherMode mode, PaddingMode padding) {
			SymmetricAlgorithm cipher = AlgorithmHelper.O(algorithm);
			if (cipher.Mode != CipherMode.ECB || !(cipher is BcStreamAlgorithm)) {
				cipher.Mode = mode;
				cipher.Padding = padding;
			}
			AlgorithmHelper.y(cipher, key);
			inner = cipher.CreateDecryptor(key, iv != null && iv.Length > 0 ? iv : null);
		}

		public int InputBlockSize { get { return inner.InputBlockSize; } }
		public int OutputBlockSize { get { return inner.OutputBlockSize; } }
		public bool CanTransformMultipleBlocks { get { return inner.CanTransformMultipleBlocks; } }
		public bool CanReuseTransform { get { return inner.CanReuseTransform; } }
		public int TransformBlock(byte[] input, int offset, int count, byte[] output, int outputOffset) { return inner.TransformBlock(input, offset, count, output, outputOffset); }
		public byte[] TransformFinalBlock(byte[] input, int offset, int count) { return inner.TransformFinalBlock(input, offset, count); }
		public void Dispose() { inner.Dispose(); }
	}

	/// <summary>AES (the Drive client's algorithm 0).</summary>
	internal sealed class AesDecryptor : SymmetricDecryptor {
		public AesDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("aes", key, iv, mode, padding) { }
	}
	/// <summary>Twofish (algorithm 9).</summary>
	internal sealed class TwofishDecryptor : SymmetricDecryptor {
		public TwofishDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("twofish", key, iv, mode, padding) { }
	}
	/// <summary>Blowfish (algorithm 1).</summary>
	internal sealed class BlowfishDecryptor : SymmetricDecryptor {
		public BlowfishDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("blowfish", key, iv, mode, padding) { }
	}
	/// <summary>CAST5 (algorithm 2).</summary>
	internal sealed class Cast5Decryptor : SymmetricDecryptor {
		public Cast5Decryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("cast5", key, iv, mode, padding) { }
	}
	/// <summary>DES (algorithm 3).</summary>
	internal sealed class DesDecryptor : SymmetricDecryptor {
		public DesDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("des", key, iv, mode, padding) { }
	}
	/// <summary>IDEA (algorithm 4).</summary>
	internal sealed class IdeaDecryptor : SymmetricDecryptor {
		public IdeaDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("idea", key, iv, mode, padding) { }
	}
	/// <summary>RC2 (algorithm 5).</summary>
	internal sealed class Rc2Decryptor : SymmetricDecryptor {
		public Rc2Decryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("rc2", key, iv, mode, padding) { }
	}
	/// <summary>XXTEA, the TEA family's default (algorithm 7).</summary>
	internal sealed class XxteaDecryptor : SymmetricDecryptor {
		public XxteaDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("xxtea", key, iv, mode, padding) { }
	}
	/// <summary>Triple DES (algorithm 8).</summary>
	internal sealed class TripleDesDecryptor : SymmetricDecryptor {
		public TripleDesDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockBits) : base("3des", key, iv, mode, padding) { }
	}
	/// <summary>RC4, a stream cipher without blocks (algorithm 6).</summary>
	internal sealed class Rc4Decryptor : SymmetricDecryptor {
		public Rc4Decryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding) : base("rc4", key, iv, mode, padding) { }
	}
}

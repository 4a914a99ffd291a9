using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace GoogleCalendarProvider {
	/// <summary>A request setting that cannot be used.</summary>
	internal class HttpTestException : Exception {
		public HttpTestException(string message) : base(message) { }
	}

	/// <summary>The row a request names does not exist (HTTP 404).</summary>
	internal class NotFoundException : Exception {
		public NotFoundException(string message) : base(message) { }
	}

	/// <summary>
	/// A request body read from another stream (caj); the zip stream writer writes through it:
	/// WriteByte(int) a byte, dm flushes, Finish closes.
	/// </summary>
	internal class ContentStream : Stream {
		internal Stream caj;
		protected ContentStream() { }
		public ContentStream(Stream inner) { caj = inner; }
		public override bool CanRead { get { return caj.CanRead; } }
		public override bool CanSeek { get { return caj.CanSeek; } }
		public override bool CanWrite { get { return caj != null && caj.CanWrite; } }
		public override long Length { get { return caj.Length; } }
		public override long Position { get { return caj.Position; } set { caj.Position = value; } }
		public override void Flush() { }
		public override int Read(byte[] buffer, int offset, int count) { return caj.Read(buffer, offset, count); }
		public override long Seek(long offset, SeekOrigin origin) { return caj.Seek(offset, origin); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
		public override void Write(byte[] buffer, int offset, int count) { caj.Write(buffer, offset, count); }
		public virtual void WriteByte(int value) { caj.WriteByte((byte)value); }
		public void dm() { caj.Flush(); }
		public virtual void Finish() { Close(); }
		protected override void Dispose(bool disposing) { if (disposing && caj != null) caj.Dispose(); base.Dispose(disposing); }
	}

	/// <summary>A request body read from a file.</summary>
	internal class FileContentStream : ContentStream {
		public FileContentStream(string path) : base(File.OpenRead(path)) { }
	}

	/// <summary>Tells whether a setting names an existing file (L).</summary>
	internal class ContentDetector {
		private readonly string value;
		public ContentDetector(string value) { this.value = value; }
		public bool L() { return !string.IsNullOrEmpty(value) && File.Exists(value); }
	}

	/// <summary>
	/// When to retry a failed request: the response path and value that mark the error (M, I), how
	/// often and how long to wait (B, Q) and how the value is matched (S: EQUALS or CONTAINS).
	/// </summary>
	internal class RetryRule : Exception {
		public string Path;
		public string Value;
		public int MaxRetries = -1;
		public int WaitTime = -1;
		public string Match;
		public RetryRule(string path) { Path = path; }
		/// <summary>An error met while a request ran (RetryPolicy.GetErrors).</summary>
		public RetryRule(Exception error) : base(error.Message, error) { }
		public void M(string path) { Path = path; }
		public void I(string value) { Value = value; }
		public void B(int maxRetries) { MaxRetries = maxRetries; }
		public void Q(int waitTime) { WaitTime = waitTime; }
		public void S(string match) { Match = match; }
	}

	/// <summary>Takes the certificates and keys a ChainValidator reads.</summary>
	internal interface CertificateSinkBase {
		void OnChunk(byte[] data, string subject, string issuer, string fingerprint, int offset, int length);
		void OnCertificate(byte[] certData, string subject, string issuer, string fingerprint, bool trusted);
		void OnStatus(int code, string description);
		void OnError(string message, int code, string detail, int severity);
		void OnMessage(string message);
	}

	/// <summary>
	/// Reads certificates: b or zi give the data (DER bytes, or PEM text with certificate or public
	/// key blocks), Q hands each certificate or key to the sink; v loads one certificate, whose SHA-1
	/// and SHA-256 fingerprints F and E return as hex.
	/// </summary>
	internal class ChainValidator {
		private CertificateSinkBase sink;
		private byte[] data;
		private X509Certificate2 current;
		private int options;

		public ChainValidator() { }
		public ChainValidator(CertificateSinkBase sink) { this.sink = sink; }
		public void o(CertificateSinkBase value) { sink = value; }
		public void S(int value) { options = value; }
		public void b(byte[] value) { data = value; }
		public void zi(string text) { data = Encoding.ASCII.GetBytes(text); }
		public void P() { data = null; current = null; }
		public void v(byte[] cert) { current = new X509Certificate2(cert); }
		public string F() { return current == null ? "" : current.Thumbprint; }
		public string E() {
			if (current == null) return "";
			using (SHA256 sha = SHA256.Create()) return ConnectionStringUtil.Qx(sha.ComputeHash(current.RawData));
		}

		public void Q() {
			if (data == null || sink == null) return;
			string text = Encoding.ASCII.GetString(data);
			MatchCollection blocks = Regex.Matches(text, "-----BEGIN ([A-Z ]+)-----(.*?)-----END \\1-----", RegexOptions.Singleline);
			if (blocks.Count == 0) {
				X509Certificate2Collection certs = new X509Certificate2Collection();
				certs.Import(data);
				foreach (X509Certificate2 c in certs) sink.OnCertificate(c.RawData, c.Subject, c.Issuer, c.Thumbprint, false);
				return;
			}
			foreach (Match m in blocks) {
				byte[] raw = Convert.FromBase64String(Regex.Replace(m.Groups[2].Value, "\\s", ""));
				if (m.Groups[1].Value == "CERTIFICATE") {
					X509Certificate2 c = new X509Certificate2(raw);
					sink.OnCertificate(raw, c.Subject, c.Issuer, c.Thumbprint, false);
				} else {
					sink.OnCertificate(raw, "", "", "", false);
				}
			}
		}
	}

	/// <summary>
	/// The event sink of a NativeConnection.
	/// </summary>
	internal interface AuthScheme { }

	/// <summary>
	/// A kept-alive HTTP session's state: its settings (YD), host and scheme (YX, YT), the URL it was
	/// opened on (Yo), its event sink (w), the response headers it holds (x, E, k) and whether it is
	/// open (i, B); G and K drop the headers and the URL, f(false) closes it.
	/// </summary>
	internal class NativeConnection : IDisposable {
		private readonly SimpleList<string> settings = new SimpleList<string>();
		private readonly SimpleList<string> headerNames = new SimpleList<string>();
		private readonly SimpleList<string> headerValues = new SimpleList<string>();
		private AuthScheme events;
		private string host, scheme, url;
		private bool open;

		public NativeConnection(object owner) { }
		public void YD(string setting) { settings.Add(setting); }
		public void YX(string value) { host = value; }
		public void YT(string value) { scheme = value; }
		public void Yo(string value) { url = value; open = true; }
		public void w(AuthScheme value) { events = value; }
		public bool i() { return open; }
		public bool B() { return url != null; }
		public string J() { return scheme + "://" + host; }
		public int x() { return headerNames.Count; }
		public string E(int index) { return headerNames[index]; }
		public string k(int index) { return headerValues[index]; }
		public void G() { headerNames.Clear(); headerValues.Clear(); }
		public void K() { url = null; }
		public void f(bool keepOpen) { open = keepOpen && open; }
		public void Dispose() { open = false; }
	}

	/// <summary>
	/// Collects the start of a response: append adds bytes, getText reads them as UTF-8.
	/// </summary>
	internal class OptionSet {
		private readonly MemoryStream bytes = new MemoryStream();
		public void append(byte[] data) { bytes.Write(data, 0, data.Length); }
		public int length() { return (int)bytes.Length; }
		public string getText() { return Encoding.UTF8.GetString(bytes.ToArray()); }
	}

	/// <summary>
	/// Decodes bytes in the named character set and hands the characters to a sink, keeping a
	/// character split between two writes whole.
	/// </summary>
	internal class CharsetDecoder {
		private readonly Decoder decoder;
		private readonly ICharacterSink sink;
		public CharsetDecoder(string charset, ICharacterSink sink) {
			Encoding encoding = charset.Replace("-", "").ToUpperInvariant() == "UTF8" ? new UTF8Encoding(false) : Encoding.GetEncoding(charset);
			this.decoder = encoding.GetDecoder();
			this.sink = sink;
		}
		public void write(byte[] buffer, int offset, int count) {
			char[] chars = new char[decoder.GetCharCount(buffer, offset, count)];
			int n = decoder.GetChars(buffer, offset, count, chars, 0);
			if (n > 0) sink.character(chars, 0, n);
		}
	}

	/// <summary>
	/// Sends one HTTP request as a RequestConfig describes it (URL, Authorization value, content
	/// type, timeout, proxy or tunnelling firewall, and the server certificate the SSLServerCert
	/// setting accepts) and hands the response's headers and body to the callback. A status of 400
	/// or more throws a KeywordException after the body was handed on.
	/// </summary>
	internal class HttpTransfer {
		private readonly RequestConfig config;
		private IRequestCallback callback;
		private string contents;
		private int statusCode;
		private HttpWebResponse response;

		public HttpTransfer(RequestConfig config) { this.config = config; }
		public void setContents(string value) { contents = value; }
		public void setCallback(IRequestCallback value) { callback = value; }
		public int getStatusCode() { return statusCode; }

		public void executeRequest(string method) {
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(config.GetTargetUrl());
			request.Method = string.IsNullOrEmpty(method) ? "GET" : method.ToUpperInvariant();
			request.Timeout = config.GetTimeout() > 0 ? config.GetTimeout() * 1000 : System.Threading.Timeout.Infinite;
			request.AllowAutoRedirect = config.GetFollowRedirects();
			if (!string.IsNullOrEmpty(config.GetAuthType()) && config.GetAuthType().IndexOf(' ') > 0)
				request.Headers[HttpRequestHeader.Authorization] = config.GetAuthType();
			if (!string.IsNullOrEmpty(config.GetAcceptHeader())) request.Accept = config.GetAcceptHeader();
			if (!string.IsNullOrEmpty(config.GetUserAgent())) request.UserAgent = config.GetUserAgent();
			request.Proxy = CreateProxy();
			string sslCert = config.GetSslCert();
			request.ServerCertificateValidationCallback = delegate (object s, X509Certificate cert, X509Chain chain, SslPolicyErrors errors) {
				return CertificateVerifier.VerifyCertificate(sslCert, config.GetLogFile(), cert == null ? null : cert.GetRawCertData(), errors == SslPolicyErrors.None);
			};
			if (contents != null) {
				byte[] body = Encoding.UTF8.GetBytes(contents);
				request.ContentType = config.GetContentType();
				request.ContentLength = body.Length;
				using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
			}
			try {
				response = (HttpWebResponse)request.GetResponse();
			} catch (WebException e) {
				response = e.Response as HttpWebResponse;
				if (response == null) throw new KeywordException("HTTP", e.Message, e);
			}
			statusCode = (int)response.StatusCode;
			if (callback != null) {
				foreach (string name in response.Headers.AllKeys) callback.header(name, response.Headers[name]);
			}
			using (Stream s = response.GetResponseStream()) {
				byte[] buffer = new byte[8192];
				long total = 0;
				int n;
				while ((n = s.Read(buffer, 0, buffer.Length)) > 0) {
					total += n;
					byte[] chunk = new byte[n];
					Array.Copy(buffer, chunk, n);
					if (callback != null) callback.body(1, total, n, chunk);
				}
			}
			if (statusCode >= 400)
				throw new KeywordException("HTTP", statusCode + " " + response.StatusDescription);
		}

		private IWebProxy CreateProxy() {
			if (!string.IsNullOrEmpty(config.GetProxyServer())) {
				WebProxy proxy = new WebProxy(config.GetProxyServer(), config.GetProxyPort() > 0 ? config.GetProxyPort() : 80);
				if (!string.IsNullOrEmpty(config.GetProxyUser())) proxy.Credentials = new NetworkCredential(config.GetProxyUser(), config.GetProxyPassword());
				return proxy;
			}
			if (!string.IsNullOrEmpty(config.GetFirewallServer()) && ConnectionStringUtil.EqualsIgnoreCase(config.GetFirewallType(), "TUNNEL")) {
				WebProxy proxy = new WebProxy(config.GetFirewallServer(), config.GetFirewallPort() > 0 ? config.GetFirewallPort() : 80);
				if (!string.IsNullOrEmpty(config.GetFirewallUser())) proxy.Credentials = new NetworkCredential(config.GetFirewallUser(), config.GetFirewallPassword());
				return proxy;
			}
			return WebRequest.DefaultWebProxy;
		}

		public void close() {
			if (response != null) response.Close();
			response = null;
		}
	}
}

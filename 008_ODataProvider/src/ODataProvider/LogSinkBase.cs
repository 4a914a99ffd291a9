using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// The HTTP transfer under the SOAP and sign-in clients: URL, method, body, content type,
	/// credentials and authentication scheme, extra headers, cookies, redirects, timeout, proxy and
	/// data limit; it sends one request and keeps the response's status line, headers and data. It
	/// reports the transfer through the On* events and the Write* log hooks that subclasses take.
	/// </summary>
	internal class LogSinkBase : FileTransferBase
	{
		private string url = "";
		private int method = 2;
		protected internal byte[] postData = MimeContext.EmptyBytes;
		private string contentType = "";
		private string charset = "";
		private string user = "";
		private string password = "";
		private int authScheme = 0;
		private string authorization = "";
		private string otherHeaders = "";
		private string userAgent = "";
		private int timeout = 60;
		private int followRedirects = 0;
		private long transferredDataLimit = -1;
		private bool useCookies = true;
		private bool keepRequest;
		private bool idle = true;
		private object proxy;
		private object ssl;
		private object localHost;
		private List<HttpCookieEntry> cookies = new List<HttpCookieEntry>();
		private string sendCookies = "";
		private byte[] transferredData = MimeContext.EmptyBytes;
		private string transferredHeaders = "";
		private string statusLine = "";
		private string responseContentType = "";
		private string responseUrl = "";

		/// <summary>The headers of the last request.</summary>
		protected internal TextBuffer requestHeaders = new TextBuffer();

		/// <summary>The last request's headers and body, kept when TransferredRequest is on.</summary>
		protected internal string ech = "";
		protected internal ByteBuffer2 eci = new ByteBuffer2();

		/// <summary>The buffer the request log is kept in, when one is wanted.</summary>
		protected internal ByteBuffer2 dxn;

		/// <summary>The user and password of a WS-Trust sign-in.</summary>
		protected internal string dya = "";
		protected internal string dyb = "";

		public LogSinkBase(object owner, object options) : base(owner, options) { }

		// ---- settings ----

		/// <summary>Sets the URL.</summary>
		public void Gp(string value) { this.url = value ?? ""; }

		/// <summary>The path of the URL.</summary>
		public string hI()
		{
			Uri uri;
			return Uri.TryCreate(this.url, UriKind.Absolute, out uri) ? uri.AbsolutePath : "";
		}

		/// <summary>The URL the last response came from (after redirects).</summary>
		public string hh() { return this.responseUrl; }

		/// <summary>Runs an action: 1 GET (a PUT of the upload file when one is set), 2 POST, 4 clears the last response.</summary>
		public void GK(int action) { this.Gs(action); }

		/// <summary>Sets the body to post.</summary>
		public void GN(byte[] value) { this.postData = value ?? MimeContext.EmptyBytes; }

		/// <summary>Sets the body to post.</summary>
		public void SetPostData(byte[] value) { this.GN(value); }

		/// <summary>The body to post.</summary>
		public byte[] hm() { return this.postData; }

		/// <summary>Sets the content type of the body.</summary>
		public void GI(string value) { this.contentType = value ?? ""; }

		/// <summary>Sets the content type of the body.</summary>
		public void SetContentType(string value) { this.GI(value); }

		/// <summary>The content type of the body.</summary>
		public string hN() { return this.contentType; }

		/// <summary>Sets the charset named in the content type.</summary>
		public void SetCharset(string value) { this.charset = value ?? ""; }

		/// <summary>Sets the user.</summary>
		public void ba(string value) { this.user = value ?? ""; }

		/// <summary>Sets the password.</summary>
		public void bR(string value) { this.password = value ?? ""; }

		public string GetUser() { return this.user; }

		public string GetPassword() { return this.password; }

		/// <summary>Sets the authentication scheme: 0 Basic, 1 Digest, 3 none, 4 NTLM, 5 Negotiate.</summary>
		public void be(int value) { this.authScheme = value; }

		/// <summary>The authentication scheme.</summary>
		public int ha() { return this.authScheme; }

		/// <summary>Sets the Authorization header, sent as given.</summary>
		public void bf(string value) { this.authorization = value ?? ""; }

		/// <summary>Sets the Authorization header, sent as given.</summary>
		public void SetAuthorization(string value) { this.bf(value); }

		/// <summary>Sets extra header lines ("Name: value", CRLF between them).</summary>
		public void bt(string value) { this.otherHeaders = value ?? ""; }

		/// <summary>Sets extra header lines.</summary>
		public void SetOtherHeaders(string value) { this.bt(value); }

		/// <summary>The extra header lines.</summary>
		public string hu() { return this.otherHeaders; }

		/// <summary>Sets the User-Agent.</summary>
		public void bw(string value) { this.userAgent = value ?? ""; }

		/// <summary>The User-Agent.</summary>
		public string hE() { return this.userAgent; }

		/// <summary>Sets the timeout in seconds; 0 waits without end.</summary>
		public void bj(int value) { this.timeout = value; }

		/// <summary>The timeout in seconds.</summary>
		public int IO() { return this.timeout; }

		/// <summary>Sets whether redirects are followed: 0 never, else always.</summary>
		public void bV(int value) { this.followRedirects = value; }

		/// <summary>Sets whether redirects are followed: 0 never, else always.</summary>
		public void SetFollowRedirects(int value) { this.bV(value); }

		/// <summary>Whether redirects are followed.</summary>
		public int hd() { return this.followRedirects; }

		/// <summary>Sets the most response bytes kept, -1 or 0 for all.</summary>
		public void bs(long value) { this.transferredDataLimit = value; }

		/// <summary>The most response bytes kept.</summary>
		public long hy() { return this.transferredDataLimit; }

		/// <summary>Sets whether the component is idle.</summary>
		public void e(bool value) { this.idle = value; }

		/// <summary>Sets whether cookies of responses are kept.</summary>
		public void SetUseCookies(bool value) { this.useCookies = value; }

		/// <summary>Sets whether the request sent is kept (FullRequest).</summary>
		public void GU(bool value) { this.keepRequest = value; }

		/// <summary>Whether the request sent is kept.</summary>
		public bool hO() { return this.keepRequest; }

		/// <summary>Sets the firewall settings.</summary>
		public void GD(object value) { this.firewall = value; }

		/// <summary>Sets the firewall settings.</summary>
		public void kt(object value) { this.firewall = value; }

		/// <summary>The firewall settings.</summary>
		public object hV() { return this.firewall; }

		/// <summary>Sets the proxy (a System.Net.IWebProxy, or null for none).</summary>
		public void rN(object value) { this.proxy = value; }

		/// <summary>The proxy.</summary>
		public object lt() { return this.proxy; }

		/// <summary>Sets the SSL settings.</summary>
		public void l(object value) { this.ssl = value; }

		/// <summary>The SSL settings.</summary>
		public object T() { return this.ssl; }

		/// <summary>Sets the local host to send from.</summary>
		public void rk(object value) { this.localHost = value; }

		/// <summary>The local host to send from.</summary>
		public object lp() { return this.localHost; }

		/// <summary>Reads or writes a setting given as "Name" or "Name=value".</summary>
		public string K(string setting) { return this.Config(setting); }

		// ---- response ----

		/// <summary>The response body.</summary>
		public byte[] Im() { return this.transferredData; }

		/// <summary>The response body.</summary>
		public byte[] GetTransferredData() { return this.transferredData; }

		/// <summary>The response headers, one "Name: value" line each.</summary>
		public string IN() { return this.transferredHeaders; }

		/// <summary>The response headers.</summary>
		public string GetTransferredHeaders() { return this.transferredHeaders; }

		/// <summary>The response status line.</summary>
		public string hb() { return this.statusLine; }

		/// <summary>The response status line.</summary>
		public string GetStatusLine() { return this.statusLine; }

		/// <summary>The content type of the response.</summary>
		public string ht() { return this.responseContentType; }

		/// <summary>The request headers sent last.</summary>
		public string hF() { return this.requestHeaders.GetText(); }

		/// <summary>The number of cookies the responses set.</summary>
		public int hz() { return this.cookies.Count; }

		/// <summary>The cookie at the index.</summary>
		public HttpCookieEntry bK(int index) { return this.cookies[index]; }

		/// <summary>The number of cookies the responses set.</summary>
		public int GetCookieCount() { return this.hz(); }

		/// <summary>The cookie at the index.</summary>
		public HttpCookieEntry GetCookie(int index) { return this.bK(index); }

		// ---- operations ----

		/// <summary>Sends a GET to the URL.</summary>
		public void Get(string value) { this.Gp(value); this.Send("GET"); }

		/// <summary>Sends a GET to the URL.</summary>
		public void MA(string value) { this.Get(value); }

		/// <summary>Posts the body to the URL.</summary>
		public void Post(string value) { this.Gp(value); this.Send("POST"); }

		/// <summary>Posts the body to the URL.</summary>
		public void V(string value) { this.Post(value); }

		/// <summary>Runs an action: 1 GET (a PUT of the upload file when one is set), 2 POST, 4 clears the last response.</summary>
		public void Gs(int action)
		{
			if (action == 1)
			{
				if (this.Downloads())
				{
					this.Send("GET");
					if (this.eao != null) this.eao.gI(this.transferredData, 0, this.transferredData.Length);
					else if (this.uploadFile.Length > 0) System.IO.File.WriteAllBytes(this.uploadFile, this.transferredData);
					if (this.dyq && this.eao != null) this.eao.Close();
					return;
				}
				if (this.eao != null || this.uploadFile.Length > 0)
				{
					this.method = 3;
					if (this.eao == null) this.postData = System.IO.File.ReadAllBytes(this.uploadFile);
					else { MemoryStream upload = new MemoryStream(); byte[] chunk = new byte[8192]; int n; while ((n = this.eao.gC(chunk, 0, chunk.Length)) > 0) upload.Write(chunk, 0, n); this.postData = upload.ToArray(); }
					this.Send("PUT");
					return;
				}
				this.Send("GET");
				return;
			}
			if (action == 4)
			{
				this.transferredData = MimeContext.EmptyBytes;
				this.transferredHeaders = "";
				this.statusLine = "";
				this.responseContentType = "";
				return;
			}
			this.method = action;
			this.Send(this.MethodName());
		}

		/// <summary>Clears the request's body, content type and extra headers before a new request.</summary>
		public void kB()
		{
			this.postData = MimeContext.EmptyBytes;
			this.contentType = "";
			this.otherHeaders = "";
		}

		/// <summary>Gives the waiting operations their turn; the transfer is synchronous.</summary>
		public void kI() { }

		/// <summary>Clears the error of the last operation before a new one starts.</summary>
		public void b() { this.C = null; }

		/// <summary>Ends an interrupted operation; a synchronous transfer has none left.</summary>
		public void RA() { }

		/// <summary>Closes the connection; each request closes its own.</summary>
		public void Ai(bool force) { }

		/// <summary>Clears the request settings and the last response.</summary>
		public virtual void Reset()
		{
			this.GK(2);
			this.postData = MimeContext.EmptyBytes;
			this.contentType = "";
			this.authorization = "";
			this.otherHeaders = "";
			this.sendCookies = "";
			this.Gs(4);
			this.C = null;
		}

		protected internal virtual void SaveState() { }

		// ---- events and log hooks, for subclasses ----

		protected internal virtual string ResolveAttribute(IParameterSource setting)
		{
			if (setting.r("HttpCookies"))
			{
				if (setting.m()) return this.sendCookies;
				this.sendCookies = setting.j();
				return "";
			}
			return base.ResolveParameter(setting);
		}

		protected internal override string ResolveParameter(IParameterSource setting) { return this.ResolveAttribute(setting); }

		/// <summary>Adds header lines ("Name: value\r\n") to the request.</summary>
		protected internal virtual void WriteHeaders(TextBuffer headers) { }

		public virtual void OnBeginElement(int level, string name) { }
		public virtual void OnBeginAttribute(string name, int index, string value, string extra) { }
		/// <summary>Before a request is sent; values[0] true asks for the cookies to send.</summary>
		public virtual void OnBoolArray(string name, bool[] values) { }
		/// <summary>An error the transfer reports.</summary>
		public virtual void OnIntString(int code, string text) { }
		public virtual void OnStringElement(string name, string value) { }
		public virtual void OnElement(string first, string second, string third, string fourth, string fifth, bool flag) { }
		/// <summary>A transfer starts (0 request, 1 response).</summary>
		public virtual void OnBeginArray(int direction) { }
		/// <summary>Data of a transfer (0 request, 1 response).</summary>
		public virtual void OnBinaryValue(int direction, long count, byte[] data) { }
		/// <summary>A transfer ends.</summary>
		public virtual void OnEndArray(int direction) { }
		/// <summary>The status of a response.</summary>
		public virtual void OnStringValue(int code, string text) { }
		/// <summary>A header of a response.</summary>
		public virtual void OnNamedValue(int index, string line, string extra) { }

		/// <summary>Writes text to the log.</summary>
		public void x(string text) { this.WriteText(text); }

		/// <summary>Writes data to the log.</summary>
		public void x(byte[] data, string first, string second, string third, bool[] flags) { this.WriteBytes(data, first, second, third, flags); }

		public virtual void WriteText(string text) { }
		public virtual void WriteBytes(byte[] data, string first, string second, string third, bool[] flags) { }
		/// <summary>Separates two entries of the request (0) or response (1) log.</summary>
		public virtual void WriteSectionBreak(int target) { }
		/// <summary>Logs the request (0) or response (1) just transferred.</summary>
		public virtual void WriteHeader(int target) { }
		public virtual void WriteLine(int level, string text, string extra) { }

		private string MethodName()
		{
			switch (this.method)
			{
				case 1: case 4: return "GET";
				case 3: return "PUT";
				case 5: return "DELETE";
				case 6: return "HEAD";
				default: return "POST";
			}
		}

		/// <summary>
		/// Sends the request and keeps the response. A status of 400 or more keeps the response and
		/// throws error 151 with the status line; a failed connection throws error 151 too.
		/// </summary>
		private void Send(string verb)
		{
			if (this.url.Length == 0) throw new DirectoryException(150, "No URL specified.");
			HttpWebRequest request;
			try { request = (HttpWebRequest)WebRequest.Create(this.url); }
			catch (Exception ex) { throw new DirectoryException(150, "Invalid URL: " + ex.Message); }
			request.Method = verb;
			request.AllowAutoRedirect = this.followRedirects != 0;
			request.Timeout = this.timeout > 0 ? this.timeout * 1000 : System.Threading.Timeout.Infinite;
			request.ReadWriteTimeout = request.Timeout;
			if (this.userAgent.Length > 0) request.UserAgent = this.userAgent;
			if (this.proxy is IWebProxy) request.Proxy = (IWebProxy)this.proxy;
			else if (this.proxy == null) request.Proxy = null;
			if (this.user.Length > 0 && this.authScheme != 3)
			{
				NetworkCredential credential = new NetworkCredential(this.user, this.password);
				int slash = this.user.IndexOf('\\');
				if (slash > 0) credential = new NetworkCredential(this.user.Substring(slash + 1), this.password, this.user.Substring(0, slash));
				string scheme = this.authScheme == 0 ? "Basic" : this.authScheme == 1 ? "Digest" : this.authScheme == 5 ? "Negotiate" : "NTLM";
				CredentialCache cache = new CredentialCache();
				cache.Add(request.RequestUri, scheme, credential);
				request.Credentials = cache;
				request.PreAuthenticate = this.authScheme == 0;
			}
			TextBuffer headers = new TextBuffer();
			if (this.authorization.Length > 0) headers.Append("Authorization: " + this.authorization + "\r\n");
			this.OnBoolArray("", new bool[] { true });
			if (this.sendCookies.Length > 0) headers.Append("Cookie: " + this.sendCookies + "\r\n");
			this.WriteHeaders(headers);
			if (this.otherHeaders.Length > 0) headers.Append(this.otherHeaders.TrimEnd('\r', '\n') + "\r\n");
			foreach (string line in headers.GetText().Split(new string[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries))
			{
				int colon = line.IndexOf(':');
				if (colon <= 0) continue;
				string name = line.Substring(0, colon).Trim();
				string value = line.Substring(colon + 1).Trim();
				if (string.Equals(name, "Cookie", StringComparison.OrdinalIgnoreCase) && request.Headers["Cookie"] != null) value = request.Headers["Cookie"] + "; " + value;
				if (string.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase)) this.contentType = value;
				else if (string.Equals(name, "User-Agent", StringComparison.OrdinalIgnoreCase)) request.UserAgent = value;
				else if (string.Equals(name, "Accept", StringComparison.OrdinalIgnoreCase)) request.Accept = value;
				else if (!WebHeaderCollection.IsRestricted(name)) request.Headers[name] = value;
			}
			bool hasBody = (verb == "POST" || verb == "PUT") && this.method != 4;
			if (hasBody)
			{
				string type = this.contentType.Length > 0 ? this.contentType : "application/x-www-form-urlencoded";
				if (this.charset.Length > 0 && type.IndexOf("charset", StringComparison.OrdinalIgnoreCase) < 0) type += "; charset=" + this.charset;
				request.ContentType = type;
			}
			this.requestHeaders = new TextBuffer();
			this.requestHeaders.Append(verb + " " + this.url + " HTTP/1.1\r\n");
			foreach (string name in request.Headers.AllKeys) this.requestHeaders.Append(name + ": " + request.Headers[name] + "\r\n");
			if (hasBody) this.requestHeaders.Append("Content-Type: " + request.ContentType + "\r\n");
			if (this.keepRequest)
			{
				this.ech = this.requestHeaders.GetText();
				this.eci = new ByteBuffer2(hasBody ? this.postData : MimeContext.EmptyBytes);
			}
			this.Gs(4);
			HttpWebResponse response = null;
			try
			{
				this.OnBeginArray(0);
				if (hasBody)
				{
					byte[] body = this.postData ?? MimeContext.EmptyBytes;
					if (this.attachedFile.Length > 0 || (verb == "POST" && this.eal != null))
					{
						MemoryStream whole = new MemoryStream();
						whole.Write(body, 0, body.Length);
						if (this.attachedFile.Length > 0) { byte[] file = System.IO.File.ReadAllBytes(this.attachedFile); whole.Write(file, 0, file.Length); }
						else { byte[] chunk = new byte[8192]; int n; while ((n = this.eal.gC(chunk, 0, chunk.Length)) > 0) whole.Write(chunk, 0, n); }
						body = whole.ToArray();
						this.attachedFile = "";
					}
					this.R[0].Total = body.Length;
					request.ContentLength = body.Length;
					using (Stream output = request.GetRequestStream()) output.Write(body, 0, body.Length);
					this.OnBinaryValue(0, body.Length, body);
				}
				this.OnEndArray(0);
				this.WriteHeader(0);
				try { response = (HttpWebResponse)request.GetResponse(); }
				catch (WebException ex)
				{
					response = ex.Response as HttpWebResponse;
					if (response == null) throw new DirectoryException(151, ex.Message);
				}
				this.ReadResponse(response);
				this.WriteHeader(1);
				int status = (int)response.StatusCode;
				this.OnStringValue(status, this.statusLine);
				if (status >= 400) throw new DirectoryException(151, "HTTP protocol error. " + this.statusLine);
			}
			catch (IOException ex) { throw new DirectoryException(151, ex.Message); }
			finally { if (response != null) response.Close(); }
		}

		private void ReadResponse(HttpWebResponse response)
		{
			this.statusLine = "HTTP/" + response.ProtocolVersion + " " + (int)response.StatusCode + " " + response.StatusDescription;
			this.responseContentType = response.ContentType ?? "";
			this.responseUrl = response.ResponseUri == null ? this.url : response.ResponseUri.ToString();
			StringBuilder headers = new StringBuilder();
			foreach (string name in response.Headers.AllKeys)
			{
				headers.Append(name).Append(": ").Append(response.Headers[name]).Append("\r\n");
				this.OnNamedValue(0, name, response.Headers[name]);
			}
			this.transferredHeaders = headers.ToString();
			if (this.useCookies)
			{
				foreach (Cookie cookie in response.Cookies) this.cookies.Add(new HttpCookieEntry(cookie.Name, cookie.Value));
				string setCookie = response.Headers["Set-Cookie"];
				if (response.Cookies.Count == 0 && !string.IsNullOrEmpty(setCookie))
				{
					string pair = setCookie.Split(';')[0];
					int equals = pair.IndexOf('=');
					if (equals > 0) this.cookies.Add(new HttpCookieEntry(pair.Substring(0, equals).Trim(), pair.Substring(equals + 1).Trim()));
				}
			}
			this.OnBeginArray(1);
			MemoryStream data = new MemoryStream();
			this.R[1].Total = response.ContentLength;
			using (Stream input = response.GetResponseStream())
			{
				byte[] chunk = new byte[8192];
				int read;
				while ((read = input.Read(chunk, 0, chunk.Length)) > 0)
				{
					if (this.transferredDataLimit > 0 && data.Length + read > this.transferredDataLimit) read = (int)(this.transferredDataLimit - data.Length);
					data.Write(chunk, 0, read);
					this.OnBinaryValue(1, data.Length, ByteUtils.CopyRange(chunk, 0, read));
					if (this.transferredDataLimit > 0 && data.Length >= this.transferredDataLimit) break;
				}
			}
			this.transferredData = data.ToArray();
			this.OnEndArray(1);
		}
	}

	/// <summary>A cookie a response set.</summary>
	internal sealed class HttpCookieEntry
	{
		private string name;
		private string value;

		public HttpCookieEntry(string name, string value)
		{
			this.name = name;
			this.value = value;
		}

		/// <summary>The name.</summary>
		public string X() { return this.name; }

		/// <summary>The value.</summary>
		public string b() { return this.value; }

		public override string ToString() { return this.name + "=" + this.value; }
	}
}

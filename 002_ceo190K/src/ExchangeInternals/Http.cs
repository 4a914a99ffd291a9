using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The settings of one HTTP request, taken from an operation's input item (user, password,
	/// authscheme, timeout, proxy_*): URL (SetUrl), content type (SetContentType), Accept (SetAccept), Authorization (SetAuthorization),
	/// connection id (SetConnectionId), form encoding (SetFormEncoding), and "Name=Value" settings (SetConfig).
	/// </summary>
	internal class HttpRequestSettings {
		internal readonly OperationItem settings;
		internal string url = "";
		internal string contentType = "";
		internal string accept = "";
		internal string authorization = null;
		internal string connectionId = null;
		internal string formEncoding = "URLENCODED";
		internal string method = null;
		internal readonly Dictionary<string, string> config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		internal readonly OrderedNameMap headers = new OrderedNameMap();

		public HttpRequestSettings(OperationItem settings) {
			this.settings = settings ?? new OperationItem();
		}
		public void SetUrl(string value) { url = value ?? ""; }
		public void SetContentType(string value) { contentType = value ?? ""; }
		public void SetAccept(string value) { accept = value ?? ""; }
		public void SetAuthorization(string value) { authorization = value; }
		public void SetConnectionId(string value) { connectionId = value; }
		public void SetFormEncoding(string value) { formEncoding = value; }
		/// <summary>The file the response is written to.</summary>
		public void SetLocalFile(string path) { localFile = path; }
		internal string localFile = null;
		/// <summary>The HTTP method (else POST with a body, GET without).</summary>
		internal void Method(string value) { method = value; }
		public void SetConfig(string setting) {
			int eq = setting.IndexOf('=');
			if (eq > 0) {
				config[setting.Substring(0, eq).Trim()] = setting.Substring(eq + 1).Trim().Trim('"');
			}
		}
		public void AddHeader(string name, string value) {
			headers.Put(name, value);
		}
		/// <summary>Sets a header (replacing one of the same name).</summary>
		public void SetHeader(string name, string value) {
			headers.Put(name, value);
		}
		/// <summary>The headers to send, by name.</summary>
		public OrderedNameMap Cy() { return headers; }
		/// <summary>The URL.</summary>
		public string sz() { return url; }
	}

	/// <summary>
	/// One HTTP exchange built on HttpRequestSettings: SetBody sets the posted text, AddFormBytes/AddFormField add form fields, SendForText sends it;
	/// ResponseContentType is the content type of the response, Release releases it.
	/// </summary>
	internal class HttpExchange {
		internal readonly HttpRequestSettings settings;
		internal string body = null;
		internal readonly List<KeyValuePair<string, object>> form = new List<KeyValuePair<string, object>>();
		private string responseContentType = "";
		private int statusCode = 0;
		private string statusText = "";
		private IResponseEvents listener = null;
		private readonly OrderedNameMap responseHeaders = new OrderedNameMap();
		private readonly OrderedNameMap cookies = new OrderedNameMap();
		private string issuer = "";
		private string subject = "";

		public HttpExchange(HttpRequestSettings settings) {
			this.settings = settings;
		}
		public void SetBody(string value) { body = value; }
		public void AddFormField(string name, string value) { form.Add(new KeyValuePair<string, object>(name, value)); }
		public void AddFormBytes(string name, byte[] value) { form.Add(new KeyValuePair<string, object>(name, value)); }
		public string ResponseContentType() { return responseContentType; }
		public int StatusCode() { return statusCode; }
		/// <summary>The status code of the response.</summary>
		public int W() { return statusCode; }
		/// <summary>The status line of the response ("200 OK").</summary>
		public string StatusLine() { return statusCode + (AL.IsNullOrEmpty(statusText) ? "" : " " + statusText); }
		/// <summary>The headers of the response (lower-case names).</summary>
		public OrderedNameMap ResponseHeaders() { return responseHeaders; }
		/// <summary>The cookies the response set.</summary>
		public OrderedNameMap Cookies() { return cookies; }
		/// <summary>The issuer and the subject of the server's certificate, or "".</summary>
		public string Issuer() { return issuer; }
		public string Subject() { return subject; }
		/// <summary>The body to send.</summary>
		public string Body() { return body ?? ""; }
		/// <summary>Hands the response to a listener: its headers, then its body in chunks, then the end of the record.</summary>
		public void SetListener(IResponseEvents responseListener) { listener = responseListener; }
		/// <summary>
		/// Parses what the listener's decoder has taken so far: the readers behind the listener read
		/// the text as it comes, so nothing waits here.
		/// </summary>
		public void Parse() { }

		/// <summary>Sends the request with a method and streams the response to the listener.</summary>
		public void SendToListener(string method) {
			settings.Method(method);
			HttpWebResponse response = Send();
			using (response) {
				Take(response);
				if (listener != null) {
					foreach (string name in response.Headers.AllKeys) {
						listener.M(name, response.Headers[name]);
					}
				}
				using (Stream stream = response.GetResponseStream()) {
					byte[] buffer = new byte[8192];
					long position = 0;
					int read;
					while ((read = stream.Read(buffer, 0, buffer.Length)) > 0) {
						if (listener != null) {
							byte[] chunk = new byte[read];
							Array.Copy(buffer, chunk, read);
							listener.c(1, position, read, chunk);
						}
						position += read;
					}
				}
				if (listener is IResponseLevelEnd) {
					((IResponseLevelEnd)listener).q(1);
				}
			}
		}

		/// <summary>Sends the request with a method and returns the body as bytes.</summary>
		internal byte[] Bytes(string method) {
			settings.Method(method);
			using (HttpWebResponse response = Send()) {
				Take(response);
				using (Stream stream = response.GetResponseStream())
				using (MemoryStream copy = new MemoryStream()) {
					stream.CopyTo(copy);
					if (!AL.IsNullOrEmpty(settings.localFile)) {
						File.WriteAllBytes(settings.localFile, copy.ToArray());
					}
					return copy.ToArray();
				}
			}
		}

		/// <summary>Sends the request and returns the response, or throws the HTTP error with its body.</summary>
		private HttpWebResponse Send() {
			HttpWebRequest request = Prepare();
			try {
				return (HttpWebResponse)request.GetResponse();
			} catch (WebException ex) {
				HttpWebResponse response = ex.Response as HttpWebResponse;
				if (response == null) {
					throw new WrappedOperationException(ex);
				}
				string text = Read(response);
				throw OperationErrors.Create(statusCode.ToString(CultureInfo.InvariantCulture), "HTTP error {0}: {1}", new object[] { statusCode, AL.IsNullOrEmpty(text) ? response.StatusDescription : Error(text) });
			}
		}

		/// <summary>The message an error body carries at the request's message paths (messagepath#, with codepath#), else the body.</summary>
		private string Error(string text) {
			OperationItem s = settings.settings;
			if (s.CountIndexed("messagepath") == 0) {
				return text;
			}
			List<string> messages = new List<string>();
			List<string> codes = new List<string>();
			for (int i = 1; i <= s.CountIndexed("messagepath"); i++) messages.Add(s.GetAttribute("messagepath#" + i));
			for (int i = 1; i <= s.CountIndexed("codepath"); i++) codes.Add(s.GetAttribute("codepath#" + i));
			string message = ResponseErrors.l(text, responseContentType.ToLower().Contains("json") ? "JSON" : "XML", "", "", AL.JoinPaths(messages.ToArray()), AL.JoinPaths(codes.ToArray()), null);
			return AL.IsNullOrEmpty(message) ? text : message;
		}

		/// <summary>Keeps the status, headers and cookies of a response.</summary>
		private void Take(HttpWebResponse response) {
			statusCode = (int)response.StatusCode;
			statusText = response.StatusDescription ?? "";
			responseContentType = response.ContentType ?? "";
			foreach (string name in response.Headers.AllKeys) {
				responseHeaders.Put(name.ToLowerInvariant(), response.Headers[name]);
			}
			foreach (Cookie cookie in response.Cookies) {
				cookies.Put(cookie.Name, cookie.Value);
			}
			string setCookie = response.Headers["Set-Cookie"];
			if (!AL.IsNullOrEmpty(setCookie) && response.Cookies.Count == 0) {
				foreach (string part in setCookie.Split(',')) {
					string pair = part.Split(';')[0];
					int eq = pair.IndexOf('=');
					if (eq > 0) {
						cookies.Put(pair.Substring(0, eq).Trim(), pair.Substring(eq + 1).Trim());
					}
				}
			}
		}
		public void Release() {
			body = null;
			form.Clear();
		}

		/// <summary>Sends the request and returns the response text.</summary>
		public string SendForText() {
			HttpWebRequest request = Prepare();
			byte[] payload = this.payload;
			string method = request.Method;
			HttpWebResponse response;
			try {
				response = (HttpWebResponse)request.GetResponse();
			}
			catch (WebException ex) {
				response = ex.Response as HttpWebResponse;
				if (response == null) {
					throw new WrappedOperationException(ex);
				}
				// A SOAP fault comes back with status 500 and an XML body: the caller reads it.
				string text = Read(response);
				if (statusCode == 500 && !AL.IsNullOrEmpty(text) && responseContentType.ToLower().Contains("xml")) {
					return text;
				}
				throw OperationErrors.Create(statusCode.ToString(CultureInfo.InvariantCulture), "HTTP error {0}: {1}", new object[] { statusCode, response.StatusDescription });
			}
			Take(response);
			string result = Read(response);
			Record(method, payload, result);
			return result;
		}

		private byte[] payload;

		/// <summary>The web request of the settings, with its body written.</summary>
		private HttpWebRequest Prepare() {
			string method = settings.method;
			byte[] payload = null;
			string contentType = settings.contentType;
			if (body != null && (body.Length > 0 || !AL.EqualsIgnoreCase(settings.method, "GET"))) {
				payload = Encoding.UTF8.GetBytes(body);
			}
			else if (form.Count > 0) {
				StringBuilder encoded = new StringBuilder();
				foreach (KeyValuePair<string, object> field in form) {
					if (encoded.Length > 0) {
						encoded.Append('&');
					}
					string value = field.Value as string ?? Convert.ToBase64String((byte[])field.Value);
					encoded.Append(Uri.EscapeDataString(field.Key)).Append('=').Append(Uri.EscapeDataString(value));
				}
				payload = Encoding.UTF8.GetBytes(encoded.ToString());
				if (AL.IsNullOrEmpty(contentType)) {
					contentType = "application/x-www-form-urlencoded";
				}
			}
			if (AL.IsNullOrEmpty(method)) {
				method = payload != null ? "POST" : "GET";
			}

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(settings.url);
			request.Method = method;
			int timeout = AL.ParseInt(settings.settings.GetAttribute("timeout"), 60);
			if (timeout > 0) {
				request.Timeout = timeout * 1000;
				request.ReadWriteTimeout = timeout * 1000;
			}
			if (!AL.IsNullOrEmpty(settings.accept)) {
				request.Accept = settings.accept;
			}
			foreach (string name in settings.headers.Keys()) {
				string value = Convert.ToString(settings.headers.Get(name));
				if (StringHelpers.EqualsIgnoreCase(name, "accept")) {
					request.Accept = value;
				} else {
					request.Headers[name] = value;
				}
			}
			// Custom headers of the input (header:name#, header:value#).
			for (int i = 1; i <= settings.settings.CountIndexed("header:name"); i++) {
				if (!AL.IsNullOrEmpty(settings.settings.GetAttribute("header:name#" + i)) && !WebHeaderCollection.IsRestricted(settings.settings.GetAttribute("header:name#" + i))) {
					request.Headers[settings.settings.GetAttribute("header:name#" + i)] = settings.settings.GetAttribute("header:value#" + i);
				}
			}
			if (!AL.IsNullOrEmpty(settings.connectionId)) {
				request.Headers["X-ConnectionId"] = settings.connectionId;
			}
			Authenticate(request);
			Proxy(request);
			Certificate(request);
			if (payload != null) {
				request.ContentType = contentType;
				request.ContentLength = payload.Length;
				using (Stream stream = request.GetRequestStream()) {
					stream.Write(payload, 0, payload.Length);
				}
			}
			this.payload = payload;
			return request;
		}

		/// <summary>
		/// With TransferredRequest=On the request and the response are appended to the logfile of
		/// the settings; with RecordToFile the response is written to that file.
		/// </summary>
		private void Record(string method, byte[] payload, string response) {
			string value;
			string logfile = settings.settings.GetAttribute("logfile");
			if (!AL.IsNullOrEmpty(logfile) && settings.config.TryGetValue("TransferredRequest", out value) && AL.EqualsIgnoreCase(value, "On")) {
				File.AppendAllText(logfile, method + " " + settings.url + Environment.NewLine
					+ (payload == null ? "" : Encoding.UTF8.GetString(payload) + Environment.NewLine)
					+ statusCode + " " + responseContentType + Environment.NewLine + response + Environment.NewLine);
			}
			if (settings.config.TryGetValue("RecordToFile", out value) && !AL.IsNullOrEmpty(value)) {
				File.WriteAllText(value, response);
			}
		}

		private string Read(HttpWebResponse response) {
			using (response) {
				statusCode = (int)response.StatusCode;
				responseContentType = response.ContentType ?? "";
				using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8)) {
					return reader.ReadToEnd();
				}
			}
		}

		/// <summary>Applies the authscheme of the settings: BASIC, DIGEST, NTLM, NEGOTIATE, OAUTH or NONE.</summary>
		private void Authenticate(HttpWebRequest request) {
			OperationItem s = settings.settings;
			string scheme = AL.DefaultIfEmpty(s.GetAttribute("authscheme"), "BASIC").ToUpperInvariant();
			if (!AL.IsNullOrEmpty(settings.authorization)) {
				request.Headers[HttpRequestHeader.Authorization] = settings.authorization;
				return;
			}
			string user = s.GetAttribute("user");
			if (scheme == "NONE" || scheme == "OAUTH" || AL.IsNullOrEmpty(user)) {
				return;
			}
			string password = s.GetAttribute("password");
			if (scheme == "BASIC") {
				request.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
				return;
			}
			string domain = null;
			int slash = user.IndexOf('\\');
			if (slash > 0) {
				domain = user.Substring(0, slash);
				user = user.Substring(slash + 1);
			}
			CredentialCache credentials = new CredentialCache();
			string authType = scheme == "DIGEST" ? "Digest" : scheme == "NTLM" ? "NTLM" : "Negotiate";
			credentials.Add(new Uri(settings.url), authType, new NetworkCredential(user, password, domain));
			request.Credentials = credentials;
		}

		/// <summary>
		/// With sslcert (or the connection's SSLServerCert) set, only that server certificate is
		/// accepted: "*" accepts any, else it is the SHA-1 thumbprint, the PEM text or a PEM file.
		/// </summary>
		private void Certificate(HttpWebRequest request) {
			OperationItem s = settings.settings;
			string expected = AL.DefaultIfEmpty(s.GetAttribute("sslcert"), s.GetAttribute("sslservercert")).Trim();
			if (AL.IsNullOrEmpty(expected)) {
				return;
			}
			if (File.Exists(expected)) {
				expected = File.ReadAllText(expected);
			}
			request.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => {
				if (expected == "*") {
					return true;
				}
				string thumbprint = BitConverter.ToString(new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate).GetCertHash()).Replace("-", "");
				string plain = expected.Replace(":", "").Replace(" ", "");
				if (string.Equals(plain, thumbprint, StringComparison.OrdinalIgnoreCase)) {
					return true;
				}
				string body = expected.Replace("-----BEGIN CERTIFICATE-----", "").Replace("-----END CERTIFICATE-----", "").Replace("\r", "").Replace("\n", "").Trim();
				return body == Convert.ToBase64String(certificate.GetRawCertData());
			};
		}

		private void Proxy(HttpWebRequest request) {
			OperationItem s = settings.settings;
			string server = s.GetAttribute("proxy_server");
			if (AL.IsNullOrEmpty(server)) {
				return;
			}
			WebProxy proxy = new WebProxy(server, AL.ParseInt(s.GetAttribute("proxy_port"), 80));
			if (!AL.IsNullOrEmpty(s.GetAttribute("proxy_user"))) {
				proxy.Credentials = new NetworkCredential(s.GetAttribute("proxy_user"), s.GetAttribute("proxy_password"));
			}
			request.Proxy = proxy;
		}
	}

	/// <summary>Runs an HttpExchange request and returns the response text (m, H, B) or bytes (T); T() gives the last text.</summary>
	internal class HttpRequestRunner {
		private string last = null;

		public string m(HttpExchange request) {
			return request.SendForText();
		}
		public string H(HttpExchange request, string method) {
			request.settings.Method(method);
			return last = request.SendForText();
		}
		public byte[] T(HttpExchange request, string method) {
			byte[] bytes = request.Bytes(method);
			last = System.Text.Encoding.UTF8.GetString(bytes);
			return bytes;
		}
		public string T() { return last; }
		public string B(HttpExchange request, string method, string charset) {
			byte[] bytes = request.Bytes(method);
			Encoding encoding = Encoding.UTF8;
			if (!AL.IsNullOrEmpty(charset)) {
				try { encoding = Encoding.GetEncoding(charset); } catch (ArgumentException) { }
			}
			return last = encoding.GetString(bytes);
		}
	}

	/// <summary>An error with a code, thrown by the operations.</summary>
	internal class OperationException : Exception {
		public readonly string Code;
		public OperationException(string code, string message) : base(message) {
			Code = code;
		}
		public OperationException(string code, string message, Exception inner) : base(message, inner) {
			Code = code;
		}
		/// <summary>The message.</summary>
		public string r() { return Message; }
		/// <summary>The code.</summary>
		public string S() { return Code; }
	}

	/// <summary>An operation failure wrapping the error that caused it.</summary>
	internal class WrappedOperationException : OperationException {
		public WrappedOperationException(string message) : base("", message) { }
		public WrappedOperationException(Exception inner) : base("", inner.Message, inner) { }
	}

	/// <summary>Builds coded errors from a format and its arguments.</summary>
	internal static class OperationErrors {
		public static OperationException Create(string code, string format, params object[] args) {
			return new OperationException(code, string.Format(CultureInfo.InvariantCulture, format, args));
		}
	}
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// The settings of one REST request, read from the operation's item (url, user, password,
	/// authscheme, timeout, charset, logfile, verbosity, proxy_*, firewall_*, ssl*, connectionpoolkey ...),
	/// with the headers, content type and authorization the callers add.
	/// </summary>
	internal partial class HttpRequest
	{
		private readonly BuilderState item;
		private string url;
		private string contentType;
		private string authorization;
		private string cookies;
		private readonly NameValueStore headers = new NameValueStore();

		public HttpRequest(BuilderState item)
		{
			this.item = item ?? new BuilderState();
			this.url = Get("url");
			this.contentType = Get("contenttype");
			this.authorization = Get("authorization");
			this.cookies = Get("cookies");
			// header:name#/header:value# pairs and header:NAME inputs are sent as headers, cookie:NAME inputs as cookies.
			for (int i = 0; i < this.item.GetIndex("header:name#"); i++) this.headers.s(this.item.GetValueAt("header:name#", i), this.item.GetValueAt("header:value#", i) ?? "");
			foreach (string name in this.item.GetNames())
			{
				if (name.StartsWith("header:", StringComparison.OrdinalIgnoreCase) && !name.EndsWith("#")) this.headers.s(name.Substring(7), Get(name));
				else if (name.StartsWith("cookie:", StringComparison.OrdinalIgnoreCase) && !name.EndsWith("#"))
				{
					if (this.cookieInputs == null) this.cookieInputs = new StringDictionary<string, string>();
					this.cookieInputs[name.Substring(7)] = Get(name);
				}
			}
		}

		private StringDictionary<string, string> cookieInputs;

		private string Get(string name) { return this.item.GetValue(name); }

		private int GetInt(string name, int value)
		{
			return StringHelper.ToInt(Get(name), value);
		}

		private bool GetBool(string name)
		{
			return StringHelper.ToBool(Get(name), false);
		}

		private bool? GetFlag(string name)
		{
			string value = Get(name);
			if (StringHelper.IsNullOrEmpty(value)) return null;
			return StringHelper.ToBool(value, false);
		}

		/// <summary>The URL.</summary>
		public string eY() { return this.url; }
		public void iO(string value) { this.url = value; }

		/// <summary>The content type of the body.</summary>
		public string Y() { return this.contentType; }
		public void lJ(string value) { this.contentType = value; }

		/// <summary>How form fields are sent: URL (urlencoded, the default), MULTIPARTFORMDATA, or QUERYSTRING (in the URL of a GET).</summary>
		public string T() { return Get("formencoding"); }

		/// <summary>The Authorization header.</summary>
		public string b() { return this.authorization; }
		public void lR(string value) { this.authorization = value; }

		/// <summary>The cookies sent.</summary>
		public string e() { return this.cookies; }
		public void ly(string value) { this.cookies = value; }

		/// <summary>Whether the cookies the response sets are kept (read back by GetCookies); they are unless a caller says not.</summary>
		public void ly(bool value) { this.keepCookies = value; }
		public bool KeepsCookies() { return this.keepCookies; }
		private bool keepCookies = true;

		/// <summary>The other headers (name to value).</summary>
		public NameValueStore MQ() { return this.headers; }
		public void W(string name, string value) { this.headers.s(name, value); }

		/// <summary>The value of a header the request sends, or null.</summary>
		public string lb(string name)
		{
			foreach (KeyValuePair<string, object> header in this.headers)
				if (string.Equals(header.Key, name, StringComparison.OrdinalIgnoreCase)) return header.Value as string;
			return null;
		}

		/// <summary>Whether the connection is taken from the pool (a pool key is set).</summary>
		public bool pM() { return !StringHelper.IsNullOrEmpty(K()); }
		public string K() { return Get("connectionpoolkey"); }

		public string O() { return Get("authscheme"); }
		public string ez() { return Get("user"); }
		public string ef() { return Get("password"); }
		public string Mx() { return Get("kerberoskdc"); }
		public string Mv() { return Get("kerberosrealm"); }
		public string Mi() { return Get("kerberosspn"); }
		public string MR() { return Get("kerberostoken"); }
		public string MK() { return Get("kerberoskeytabfile"); }

		/// <summary>The log file and its verbosity (-1 when no log file is set).</summary>
		public string GetLogFile() { return Get("logfile"); }
		public int GetVerbosity() { return StringHelper.IsNullOrEmpty(GetLogFile()) ? -1 : GetInt("verbosity", 1); }
		public string i() { return Get("connectionid"); }
		public bool? MD() { return GetFlag("hiderequestfromlogfile"); }
		public bool? MS() { return GetFlag("hideresponsefromlogfile"); }
		public bool Mf() { return GetBool("redactlogs"); }
		public ValueList<string> ej()
		{
			ValueList<string> names = new ValueList<string>();
			string value = Get("redactednames");
			if (!StringHelper.IsNullOrEmpty(value)) foreach (string name in value.Split(',')) names.Add(name.Trim());
			return names;
		}

		private readonly ValueList<string> addedSettings = new ValueList<string>();

		/// <summary>Internal settings of the connection ("name=value": the internalconfig# inputs and those added).</summary>
		public ValueList<string> c()
		{
			int count = this.item.GetIndex("internalconfig#");
			if (count == 0 && this.addedSettings.Count == 0) return null;
			ValueList<string> settings = new ValueList<string>();
			for (int i = 0; i < count; i++) settings.Add(this.item.GetValueAt("internalconfig#", i));
			settings.AddRange(this.addedSettings);
			return settings;
		}

		/// <summary>Adds an internal setting of the connection ("name=value").</summary>
		public void lQ(string setting) { this.addedSettings.Add(setting); }

		/// <summary>Adds cookies sent with the request.</summary>
		public void K(string[] names, string[] values)
		{
			if (this.cookieInputs == null) this.cookieInputs = new StringDictionary<string, string>();
			for (int i = 0; i < names.Length; i++) this.cookieInputs[names[i]] = values[i];
		}

		public string eM() { return Get("proxy_auto"); }
		public string eA() { return Get("proxy_server"); }
		public int eb() { return GetInt("proxy_port", 80); }
		public string ee() { return Get("proxy_authscheme"); }
		public string eQ() { return Get("proxy_user"); }
		public string eO() { return Get("proxy_password"); }
		public string ep() { return Get("proxy_authtoken"); }
		public string ew() { return Get("proxy_ssltype"); }
		public string eG() { return Get("proxy_exceptions"); }

		public string Mb() { return Get("firewall_server") ?? Get("firewall_host"); }
		public int MO() { return GetInt("firewall_port", 0); }
		public string Mw() { return Get("firewall_user"); }
		public string MG() { return Get("firewall_password"); }
		public string MA() { return Get("firewall_type"); }

		/// <summary>The file of recorded requests the handler replays in place of the server.</summary>
		public string Mn() { return Get("httptestfile"); }
		public bool Mh() { return GetBool("httptestfilekeeplines"); }
		/// <summary>The recording of requests into a test file; no setting starts one.</summary>
		public RequestRecording GetRecording() { return null; }

		public string h() { return Get("charset"); }
		public int eT() { return GetInt("timeout", 60); }
		public int eL() { return GetInt("inbuffersize", 65536); }
		public string pf() { return Get("useragent"); }

		/// <summary>The SSL settings: server certificate, client certificate store, type, password, subject.</summary>
		public string ec() { return Get("sslcert"); }
		public string ei() { return Get("sslclientcert"); }
		public string eR() { return Get("sslclientcerttype"); }
		public string ev() { return Get("sslclientcertpassword"); }
		public string ex() { return Get("sslclientcertsubject"); }
		/// <summary>The SSL protocols allowed (null: the framework's).</summary>
		public string MT() { return Get("sslenabledprotocols"); }

		/// <summary>Whether redirects are followed.</summary>
		public bool MU() { return !string.Equals(Get("followredirects"), "false", StringComparison.OrdinalIgnoreCase); }
		/// <summary>Whether cookies a response sets are kept on the connection.</summary>
		public bool Mj() { return !string.Equals(Get("usecookies"), "false", StringComparison.OrdinalIgnoreCase); }
		/// <summary>The largest response kept (0: all).</summary>
		public int eK() { return GetInt("maxresponsesize", 0); }
		/// <summary>The If-Modified-Since date.</summary>
		public string Mc() { return Get("ifmodifiedsince"); }
		/// <summary>The byte range asked for.</summary>
		public string eU() { return Get("range"); }
		/// <summary>The referer.</summary>
		public string ML() { return Get("referer"); }
		/// <summary>The local host the connection binds to.</summary>
		public string G() { return Get("localhost"); }
		/// <summary>The cookies the cookie:NAME inputs give (name to value), or null.</summary>
		public StringDictionary<string, string> j() { return this.cookieInputs; }
		/// <summary>The content type that error responses are read as (empty: the response's).</summary>
		public string Me() { return Get("errorcontenttype"); }

		/// <summary>The status codes that are retried.</summary>
		public int[] eh()
		{
			string value = Get("retrystatuscodes");
			if (StringHelper.IsNullOrEmpty(value)) return new int[0];
			List<int> codes = new List<int>();
			foreach (string code in value.Split(',')) codes.Add(StringHelper.ToInt(code.Trim(), 0));
			return codes.ToArray();
		}

		/// <summary>Error texts that are retried.</summary>
		public string[] en()
		{
			string value = Get("retryerrors");
			return StringHelper.IsNullOrEmpty(value) ? new string[0] : value.Split('|');
		}

		/// <summary>Whether failed connections are retried.</summary>
		public bool eD() { return GetBool("retryconnectionerrors"); }
	}

	/// <summary>A recording of requests and responses into a test file (the replay format of HttpRequestHandler).</summary>
	internal sealed class RequestRecording
	{
		/// <summary>The line break of the file.</summary>
		public string afz = "\r\n";
		/// <summary>The file.</summary>
		public string m;
		/// <summary>The next line of the file.</summary>
		public int t;
		/// <summary>Sent headers, received headers, request body.</summary>
		public string G, b, o;
		/// <summary>The response body received.</summary>
		public ByteBuffer c = new ByteBuffer();
		/// <summary>Encode the request, encode the response.</summary>
		public bool a, u;
		/// <summary>Record: the method, the request headers, the request lines, the status, the response headers, the response lines, ignore order, case insensitive, the URL.</summary>
		public bool Y, S, n, O, p, W, g, D, B;
	}

	/// <summary>The events of an HTTP connection: headers and messages.</summary>
	internal interface IHeaderSink
	{
		void OnInfo(string text, int code, string detail);
		void OnWarning(int code, string text);
		void OnErrorMessage(int code, string text);
		void OnHeader(string name, string value);
		void OnRedirect(string url, bool[] follow);
		void OnCookie(string name, string value, string expires, string domain, string path, bool secure);
	}

	/// <summary>The events of an HTTP connection: status, stages and data (0 request, 1 response).</summary>
	internal interface IBodySink
	{
		void OnStatus(int code, string text);
		void OnResponseStatus(string version, int code, string text);
		void OnRequestStage(int stage);
		void OnCompleted(int stage);
		void OnData(int direction, long total, int kind, byte[] data);
		void OnLogLine(string line);
		void OnResponseStored(byte[] data, string text, string contentType, string extra, bool[] accept);
		void OnAuthentication(int level, string message, string kind);
	}

	/// <summary>A listener that takes a connection's events with the data as a slice.</summary>
	internal interface ISecondaryListener
	{
		void v(int code, string text);
		void H(string text, int code, string detail);
		void J(int code, string text);
		void S(int code, string text);
		void n(string name, string value);
		void f(string url, bool[] follow);
		void g(string name, string value, string expires, string domain, string path, bool secure);
		void D(string version, int code, string text);
		void v(int stage);
		void Q(int stage);
		void U(int direction, byte[] data, int offset, int length);
		void D(string line);
		void U(byte[] data, string text, string contentType, string extra, bool[] accept);
	}

	/// <summary>
	/// A failure that the caller may retry (a status or connection error the request names), or an
	/// error an error body matched: the rule it matched (the path in the body, CONTAINS or an exact
	/// match, and the value) travels with it.
	/// </summary>
	internal class FilterRule : CompileException
	{
		private string path, kind, value;

		public FilterRule(string code, string message) : base(code, message) { }

		/// <summary>The path of the value in the error body, how it is matched (CONTAINS or exact) and the value.</summary>
		public string W() { return this.path; }
		public string O() { return this.kind; }
		public string F() { return this.value; }

		/// <summary>Takes the rule another error matched.</summary>
		public void O(FilterRule rule)
		{
			this.path = rule.path;
			this.kind = rule.kind;
			this.value = rule.value;
		}
	}

	/// <summary>
	/// Reads the body of an error response (JSON or XML) for the server's message.
	/// </summary>
	internal sealed class ResponseHandler
	{
		private readonly string contentType;
		private readonly HttpRequest request;
		private readonly MemoryStream body = new MemoryStream();
		private int status;

		public ResponseHandler(string contentType, HttpRequest request)
		{
			this.contentType = contentType ?? "";
			this.request = request;
		}

		/// <summary>Takes the status; a retried status gives the rule to retry with.</summary>
		public FilterRule a(int statusCode)
		{
			this.status = statusCode;
			return null;
		}

		/// <summary>Takes a piece of the body.</summary>
		public FilterRule R(byte[] data, int offset, int length)
		{
			this.body.Write(data, offset, length);
			return null;
		}

		/// <summary>The server's message: the message of the error the body holds, else the body's text.</summary>
		public string a()
		{
			string charset = StringHelper.IsNullOrEmpty(request.h()) ? "utf-8" : request.h();
			string text = Encoding.GetEncoding(charset).GetString(this.body.ToArray()).Trim();
			if (text.Length == 0) return null;
			try
			{
				if (text.StartsWith("{"))
				{
					ContentCursor json = new ContentCursor();
					json.n(text);
					string message = json.Find("message");
					if (message != null) return message;
				}
				else if (text.StartsWith("<"))
				{
					System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
					xml.LoadXml(text);
					foreach (System.Xml.XmlNode node in xml.GetElementsByTagName("*"))
						if (node.LocalName == "message" || node.LocalName == "faultstring") return node.InnerText;
				}
			}
			catch (Exception) { }
			return text;
		}
	}

	/// <summary>
	/// An HTTP connection (over the framework's HttpWebRequest): its settings, a request and the
	/// events of the transfer handed to its listener.
	/// </summary>
	internal class Connection
	{
		private IHeaderSink listener;
		private readonly Dictionary<string, string> config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private int authScheme = 0;
		private string user = "", password = "";
		private string proxyServer = "", proxyUser = "", proxyPassword = "";
		private int proxyPort = 80, proxyAuthScheme = 0, proxySsl = 0;
		private bool proxyAuto;
		private string firewallHost = "", firewallUser = "", firewallPassword = "";
		private int firewallPort, firewallType;
		private string url = "", host = "", scheme = "", method = "GET";
		private string contentType = "", authorization = "", cookies = "", otherHeaders = "", range = "", accept = "", referer = "", ifModifiedSince = "", localHost = "";
		private readonly List<KeyValuePair<string, string>> cookieList = new List<KeyValuePair<string, string>>();
		private byte[] body = new byte[0];
		private int timeout = 60, followRedirects = 1, maxResponse = 0;
		private bool useCookies = true, keepData = true;
		private string statusLine = "", receivedHeaders = "", sentHeaders = "";
		private byte[] responseData = new byte[0];
		private long transferred;
		private string clientCertStore = "", clientCertPassword = "", clientCertSubject = "", serverCert = "", sslProtocols = null;
		private int clientCertType;
		private volatile HttpWebRequest current;

		/// <summary>Sets the listener of the events.</summary>
		public void SetListener(IHeaderSink sink) { this.listener = sink; }

		/// <summary>Sets ("name=value") or reads ("name") a setting of the connection.</summary>
		public string xn(string setting)
		{
			int equals = setting.IndexOf('=');
			if (equals < 0)
			{
				if (string.Equals(setting, "SentHeaders", StringComparison.OrdinalIgnoreCase)) return this.sentHeaders;
				if (string.Equals(setting, "BytesTransferred", StringComparison.OrdinalIgnoreCase)) return "" + this.transferred;
				string value;
				return this.config.TryGetValue(setting, out value) ? value : "";
			}
			this.config[setting.Substring(0, equals).Trim()] = setting.Substring(equals + 1).Trim();
			return "";
		}

		/// <summary>The authentication scheme: 0 basic, 1 digest, 2 proprietary, 3 none, 4 NTLM, 5 negotiate.</summary>
		public void I(int scheme) { this.authScheme = scheme; }
		public int E() { return this.authScheme; }
		public void xS(string value) { this.user = value ?? ""; }
		public string u() { return this.user; }
		public void z(string value) { this.password = value ?? ""; }
		public string aan() { return this.password; }

		/// <summary>The proxy: server and port, scheme, user, password, SSL use (0 auto, 1 always, 2 never, 3 tunnel), detection.</summary>
		public void k(string server, int port) { this.proxyServer = server ?? ""; this.proxyPort = port; }
		public void xx(int scheme) { this.proxyAuthScheme = scheme; }
		public void xA(string value) { this.proxyUser = value ?? ""; }
		public void xE(string value) { this.proxyPassword = value ?? ""; }
		public void xL(int value) { this.proxySsl = value; }
		public void xg(bool value) { this.proxyAuto = value; }

		/// <summary>The firewall: reset, host, port, user, password, type (0 none, 1 tunnel, 2 SOCKS4, 3 SOCKS5).</summary>
		public void a() { this.firewallHost = this.firewallUser = this.firewallPassword = ""; this.firewallPort = this.firewallType = 0; }
		public void v(string value) { this.firewallHost = value ?? ""; }
		public void aan(int value) { this.firewallPort = value; }
		public void n(string value) { this.firewallUser = value ?? ""; }
		public void J(string value) { this.firewallPassword = value ?? ""; }
		public void D(int value) { this.firewallType = value; }

		/// <summary>The SSL protocols allowed.</summary>
		public void y(string protocols) { this.sslProtocols = protocols; }
		/// <summary>The client certificate: store type, store, password, subject.</summary>
		public void n(int type, string store, string storePassword, string subject)
		{
			this.clientCertType = type; this.clientCertStore = store ?? ""; this.clientCertPassword = storePassword ?? ""; this.clientCertSubject = subject ?? "";
		}
		/// <summary>The server certificate taken, from a file.</summary>
		public void xI(string file) { this.serverCert = File.ReadAllText(file); }
		/// <summary>The server certificate taken, encoded (type, data, password, subject).</summary>
		public void E(int type, string data, string storePassword, string subject) { this.serverCert = data ?? ""; }

		/// <summary>The largest response kept (0: all).</summary>
		public void xQ(int value) { this.maxResponse = value; }
		/// <summary>Whether the response data is kept.</summary>
		public void A(bool value) { this.keepData = value; }
		/// <summary>Follow redirects: 0 never, 1 always.</summary>
		public void f(int value) { this.followRedirects = value; }
		public int Y() { return this.followRedirects; }
		/// <summary>The timeout in seconds (0: none).</summary>
		public void xH(int seconds) { this.timeout = seconds; }
		/// <summary>Whether cookies a response sets are sent again.</summary>
		public void k(bool value) { this.useCookies = value; }

		/// <summary>The URL, host and scheme.</summary>
		public void xD(string value) { this.url = value ?? ""; }
		public string f() { return this.url; }
		public void xJ(string value) { this.host = value; }
		public void xv(string value) { this.scheme = value; }
		/// <summary>The host the URL names (used to redact it in logs).</summary>
		public string M() { return this.host; }

		public void M(string value) { this.ifModifiedSince = value ?? ""; }
		public void xy(string value) { this.localHost = value ?? ""; }
		public void C(string value) { this.authorization = value ?? ""; }
		public void xC(string value) { this.range = value ?? ""; }
		public void L(string value) { this.cookies = value ?? ""; }
		public void Q(string value) { this.contentType = value ?? ""; }
		public void o(string value) { this.referer = value ?? ""; }
		/// <summary>Adds a cookie sent.</summary>
		public void C(string name, string value) { this.cookieList.Add(new KeyValuePair<string, string>(name, value)); }
		/// <summary>The other headers ("Name: value" lines).</summary>
		public void R(string value) { this.otherHeaders = value ?? ""; }
		/// <summary>The method.</summary>
		public void t(string value) { this.method = value; }
		public string I() { return this.method; }
		/// <summary>The body sent.</summary>
		public void xw(byte[] value) { this.body = value ?? new byte[0]; }
		public byte[] R() { return this.body; }

		/// <summary>The status line, the headers received and the length of the data received.</summary>
		public string t() { return this.statusLine; }
		public string x() { return this.receivedHeaders; }
		public int h() { return this.responseData.Length; }

		/// <summary>Reports a cookie and a header as received (a replayed response).</summary>
		public void x(string name, string value, string expires, string domain, string path, bool secure)
		{
			if (this.listener != null) this.listener.OnCookie(name, value, expires, domain, path, secure);
		}

		public void E(string name, string value)
		{
			if (this.listener != null) this.listener.OnHeader(name, value);
		}

		/// <summary>Requests: GET, HEAD, PUT, DELETE (no body), the set method with the body.</summary>
		public void xt(string target) { Send(target, "GET", false); }
		public void xk(string target) { Send(target, "HEAD", false); }
		public void xo(string target) { Send(target, "PUT", true); }
		public void xf(string target) { Send(target, "DELETE", false); }
		public void xM(string target) { Send(target, this.method, true); }

		/// <summary>Stops the transfer under way.</summary>
		public void C()
		{
			HttpWebRequest request = this.current;
			if (request != null) request.Abort();
		}

		private IBodySink Body { get { return this.listener as IBodySink; } }

		private void Send(string target, string verb, bool withBody)
		{
			if (StringHelper.IsNullOrEmpty(target)) throw new ClientException("No URL specified.");
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(target);
			request.Method = verb;
			request.AllowAutoRedirect = this.followRedirects != 0;
			request.Timeout = this.timeout > 0 ? this.timeout * 1000 : System.Threading.Timeout.Infinite;
			request.ReadWriteTimeout = request.Timeout;
			request.KeepAlive = true;
			string agent;
			if (this.config.TryGetValue("UserAgent", out agent)) request.UserAgent = agent;
			if (this.proxyAuto) request.Proxy = WebRequest.DefaultWebProxy;
			else if (this.proxyServer.Length > 0)
			{
				WebProxy proxy = new WebProxy(this.proxyServer, this.proxyPort);
				if (this.proxyUser.Length > 0) proxy.Credentials = new NetworkCredential(this.proxyUser, this.proxyPassword);
				request.Proxy = proxy;
			}
			else if (this.firewallHost.Length > 0 && this.firewallType == 1) request.Proxy = new WebProxy(this.firewallHost, this.firewallPort);
			else request.Proxy = null;
			if (this.user.Length > 0 && this.authScheme != 3)
			{
				NetworkCredential credential = new NetworkCredential(this.user, this.password);
				int slash = this.user.IndexOf('\\');
				if (slash > 0) credential = new NetworkCredential(this.user.Substring(slash + 1), this.password, this.user.Substring(0, slash));
				string name = this.authScheme == 0 ? "Basic" : this.authScheme == 1 ? "Digest" : this.authScheme == 5 ? "Negotiate" : "NTLM";
				CredentialCache cache = new CredentialCache();
				cache.Add(request.RequestUri, name, credential);
				request.Credentials = cache;
				request.PreAuthenticate = this.authScheme == 0;
			}
			string configured;
			if (this.authorization.Length > 0) request.Headers["Authorization"] = this.authorization;
			else if (this.config.TryGetValue("Authorization", out configured) && configured.Length > 0) request.Headers["Authorization"] = configured;
			StringBuilder cookieText = new StringBuilder(this.cookies);
			foreach (KeyValuePair<string, string> cookie in this.cookieList)
				cookieText.Append(cookieText.Length > 0 ? "; " : "").Append(cookie.Key).Append('=').Append(cookie.Value);
			if (cookieText.Length > 0) request.Headers["Cookie"] = cookieText.ToString();
			if (this.accept.Length > 0) request.Accept = this.accept;
			if (this.referer.Length > 0) request.Referer = this.referer;
			if (this.ifModifiedSince.Length > 0) request.IfModifiedSince = DateTime.Parse(this.ifModifiedSince, System.Globalization.CultureInfo.InvariantCulture);
			if (this.range.Length > 0) request.Headers["Range"] = this.range.StartsWith("bytes") ? this.range : "bytes=" + this.range;
			foreach (string line in this.otherHeaders.Split(new string[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries))
			{
				int colon = line.IndexOf(':');
				if (colon <= 0) continue;
				string name = line.Substring(0, colon).Trim();
				string value = line.Substring(colon + 1).Trim();
				if (value == "\"\"") value = "";
				if (string.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase)) this.contentType = value;
				else if (string.Equals(name, "Accept", StringComparison.OrdinalIgnoreCase)) request.Accept = value;
				else if (string.Equals(name, "User-Agent", StringComparison.OrdinalIgnoreCase)) request.UserAgent = value;
				else if (string.Equals(name, "Content-Length", StringComparison.OrdinalIgnoreCase)) { }
				else request.Headers[name] = value;
			}
			bool sendBody = withBody && !(verb == "GET" && this.body.Length == 0) && verb != "HEAD";
			if (sendBody || this.body.Length > 0 && verb != "GET" && verb != "HEAD")
				request.ContentType = this.contentType.Length > 0 ? this.contentType : "application/x-www-form-urlencoded";

			StringBuilder sent = new StringBuilder(verb + " " + target + " HTTP/1.1\r\n");
			foreach (string name in request.Headers.AllKeys) sent.Append(name).Append(": ").Append(request.Headers[name]).Append("\r\n");
			this.sentHeaders = sent.ToString();
			this.statusLine = this.receivedHeaders = "";
			this.responseData = new byte[0];
			this.transferred = 0;

			request.ServerCertificateValidationCallback = delegate(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
			{
				bool[] accept = new bool[] { errors == System.Net.Security.SslPolicyErrors.None };
				if (Body != null && certificate != null) Body.OnResponseStored(certificate.GetRawCertData(), certificate.Subject, certificate.Issuer, errors.ToString(), accept);
				return accept[0];
			};
			this.current = request;
			HttpWebResponse response = null;
			try
			{
				if (Body != null)
				{
					Body.OnStatus(0, "Connected to " + request.RequestUri.Host);
					Body.OnRequestStage(0);
				}
				if (verb != "GET" && verb != "HEAD" && (sendBody || this.body.Length > 0))
				{
					request.ContentLength = this.body.Length;
					using (Stream output = request.GetRequestStream()) output.Write(this.body, 0, this.body.Length);
					if (Body != null) Body.OnData(0, this.body.Length, 0, this.body);
				}
				if (Body != null) Body.OnCompleted(0);
				try { response = (HttpWebResponse)request.GetResponse(); }
				catch (WebException ex)
				{
					response = ex.Response as HttpWebResponse;
					if (response == null) throw new ConnectionRefusedException(ErrorCode(ex), "Connection failed: " + ex.Message);
				}
				Receive(response, verb);
				int status = (int)response.StatusCode;
				if (status >= 400) throw new ClientException("HTTP protocol error. " + status + " " + response.StatusDescription);
				if (Body != null) Body.OnCompleted(1);
			}
			catch (IOException ex) { throw new ConnectionRefusedException(10054, "Connection failed: " + ex.Message); }
			finally
			{
				this.current = null;
				if (response != null) response.Close();
			}
		}

		private static int ErrorCode(WebException ex)
		{
			if (ex.Status == WebExceptionStatus.Timeout) return 10060;
			if (ex.Status == WebExceptionStatus.ConnectFailure) return 10061;
			if (ex.Status == WebExceptionStatus.NameResolutionFailure) return 11001;
			return 10054;
		}

		private void Receive(HttpWebResponse response, string verb)
		{
			int status = (int)response.StatusCode;
			string version = response.ProtocolVersion.ToString();
			this.statusLine = "HTTP/" + version + " " + status + " " + response.StatusDescription;
			if (Body != null) Body.OnResponseStatus(version, status, response.StatusDescription);
			StringBuilder received = new StringBuilder();
			foreach (string name in response.Headers.AllKeys)
			{
				string value = response.Headers[name];
				received.Append(name).Append(": ").Append(value).Append("\r\n");
				if (this.listener != null) this.listener.OnHeader(name, value);
			}
			this.receivedHeaders = received.ToString();
			string setCookie = response.Headers["Set-Cookie"];
			if (!StringHelper.IsNullOrEmpty(setCookie) && this.listener != null)
			{
				foreach (string one in setCookie.Split(','))
				{
					string pair = one.Split(';')[0];
					int equals = pair.IndexOf('=');
					if (equals <= 0) continue;
					string name = pair.Substring(0, equals).Trim();
					string value = pair.Substring(equals + 1).Trim();
					if (this.useCookies) this.cookieList.Add(new KeyValuePair<string, string>(name, value));
					this.listener.OnCookie(name, value, null, null, null, false);
				}
			}
			if (Body != null) Body.OnRequestStage(1);
			if (verb == "HEAD") return;
			MemoryStream data = new MemoryStream();
			using (Stream input = response.GetResponseStream())
			{
				byte[] chunk = new byte[8192];
				int read;
				while ((read = input.Read(chunk, 0, chunk.Length)) > 0)
				{
					if (this.maxResponse > 0 && data.Length + read > this.maxResponse) read = (int)(this.maxResponse - data.Length);
					if (this.keepData) data.Write(chunk, 0, read);
					this.transferred += read;
					byte[] piece = new byte[read];
					Array.Copy(chunk, piece, read);
					if (Body != null) Body.OnData(1, this.transferred, 0, piece);
					if (this.maxResponse > 0 && this.transferred >= this.maxResponse) break;
				}
			}
			this.responseData = data.ToArray();
		}
	}

	/// <summary>A connection of the pool with the listener it hands its events to.</summary>
	internal sealed class PooledConnection
	{
		private readonly Connection connection = new Connection();
		private readonly string key;
		private bool configured;

		public PooledConnection(string key) { this.key = key; }

		public string Key { get { return this.key; } }

		/// <summary>The connection, its events handed to the listener.</summary>
		public Connection a(IHeaderSink listener)
		{
			this.connection.SetListener(listener);
			return this.connection;
		}

		/// <summary>Whether the connection was set up before (its proxy, firewall and other settings stay).</summary>
		public bool i()
		{
			bool was = this.configured;
			this.configured = true;
			return was;
		}
	}

	/// <summary>The pool of HTTP connections, by key (URL, pool key and client certificate).</summary>
	internal sealed class ConnectionPool
	{
		private static readonly ConnectionPool instance = new ConnectionPool();
		private readonly Dictionary<string, Stack<PooledConnection>> idle = new Dictionary<string, Stack<PooledConnection>>();

		public static ConnectionPool r() { return instance; }

		/// <summary>The key of a connection: the pool key, else the URL's scheme, host and port; with the client certificate.</summary>
		public static string q(string url, string poolKey, string certStore, string certSubject)
		{
			string key = poolKey;
			if (StringHelper.IsNullOrEmpty(key))
			{
				try
				{
					Uri uri = new Uri(url);
					key = uri.Scheme + "://" + uri.Host + ":" + uri.Port;
				}
				catch (Exception) { key = url ?? ""; }
			}
			return key + "|" + (certStore ?? "") + "|" + (certSubject ?? "");
		}

		/// <summary>A connection of the key: an idle one of the pool when pooled, else a new one.</summary>
		public PooledConnection G(string key, bool pooled)
		{
			if (pooled)
			{
				lock (this.idle)
				{
					Stack<PooledConnection> stack;
					if (this.idle.TryGetValue(key, out stack) && stack.Count > 0) return stack.Pop();
				}
			}
			return new PooledConnection(key);
		}

		/// <summary>Gives a connection back to the pool.</summary>
		public void G(PooledConnection connection)
		{
			lock (this.idle)
			{
				Stack<PooledConnection> stack;
				if (!this.idle.TryGetValue(connection.Key, out stack)) this.idle[connection.Key] = stack = new Stack<PooledConnection>();
				if (!stack.Contains(connection)) stack.Push(connection);
			}
		}

		/// <summary>Takes a connection out of the pool for good.</summary>
		public void d(PooledConnection connection)
		{
			lock (this.idle)
			{
				Stack<PooledConnection> stack;
				if (this.idle.TryGetValue(connection.Key, out stack) && stack.Contains(connection))
					this.idle[connection.Key] = new Stack<PooledConnection>(new List<PooledConnection>(stack).FindAll(c => c != connection));
			}
		}
	}

	/// <summary>The string and byte helpers of the HTTP layer.</summary>
	internal static partial class StringHelper
	{
		/// <summary>The text as UTF-8 bytes.</summary>
		public static byte[] ToUtf8Bytes(string text) { return text == null ? null : Encoding.UTF8.GetBytes(text); }

		/// <summary>UTF-8 bytes as text.</summary>
		public static string Wq(byte[] data) { return data == null ? null : Encoding.UTF8.GetString(data); }

		/// <summary>The text as bytes of the charset (null stays null).</summary>
		public static byte[] Ug(string text, string charset)
		{
			return text == null ? null : Encoding.GetEncoding(IsNullOrEmpty(charset) ? "utf-8" : charset).GetBytes(text);
		}

		/// <summary>Bytes of the charset as text ("" for none).</summary>
		public static string UP(byte[] data, string charset)
		{
			return data == null ? "" : Encoding.GetEncoding(IsNullOrEmpty(charset) ? "utf-8" : charset).GetString(data);
		}

		/// <summary>A part of the bytes as UTF-8 text.</summary>
		public static string jP(byte[] data, int offset, int length) { return Encoding.UTF8.GetString(data, offset, length); }

		/// <summary>Bytes as base64.</summary>
		public static string ToBase64(byte[] data) { return Convert.ToBase64String(data ?? new byte[0]); }

		/// <summary>The UTF-8 bytes of the text as base64.</summary>
		public static string bu(string text) { return ToBase64(ToUtf8Bytes(text ?? "")); }

		/// <summary>Base64 text as bytes.</summary>
		public static byte[] bC(string text) { return Convert.FromBase64String(text ?? ""); }

		/// <summary>Splits the text at each separator, the pieces trimmed or not.</summary>
		public static string[] je(string text, bool trim, string separator)
		{
			if (text == null) return new string[0];
			string[] pieces = text.Split(new string[] { separator }, StringSplitOptions.None);
			if (trim) for (int i = 0; i < pieces.Length; i++) pieces[i] = pieces[i].Trim();
			return pieces;
		}

		/// <summary>The pieces as a list.</summary>
		public static ItemCollection<string> Wf(string[] pieces) { return new ItemCollection<string>(pieces ?? new string[0]); }

		/// <summary>A certificate setting: the text of the file it names, else the value itself.</summary>
		public static string F(string value, bool binary)
		{
			if (!IsNullOrEmpty(value) && j(value) && File.Exists(value)) return binary ? ToBase64(File.ReadAllBytes(value)) : File.ReadAllText(value);
			return value;
		}

		/// <summary>The text with its XML character references decoded (&amp;lt; &amp;gt; &amp;amp; &amp;quot; &amp;apos;, and numeric ones when asked).</summary>
		public static string DecodeXmlReferences(string text, bool numeric)
		{
			if (text == null || text.IndexOf('&') < 0) return text;
			string decoded = System.Text.RegularExpressions.Regex.Replace(text, "&(lt|gt|quot|apos|#[0-9]+|#x[0-9a-fA-F]+);", m =>
			{
				string name = m.Groups[1].Value;
				switch (name)
				{
					case "lt": return "<";
					case "gt": return ">";
					case "quot": return "\"";
					case "apos": return "'";
				}
				if (!numeric) return m.Value;
				return ((char)(name.StartsWith("#x") ? Convert.ToInt32(name.Substring(2), 16) : int.Parse(name.Substring(1)))).ToString();
			});
			return decoded.Replace("&amp;", "&");
		}

		/// <summary>Header lines without the blank lines at their end.</summary>
		public static string bN(string text) { return text == null ? "" : text.TrimEnd('\r', '\n'); }

		/// <summary>The text of a file in the charset.</summary>
		public static string T(string file, string charset) { return File.ReadAllText(file, Encoding.GetEncoding(IsNullOrEmpty(charset) ? "utf-8" : charset)); }

		/// <summary>All the bytes of a source.</summary>
		public static byte[] V(FileSource source)
		{
			MemoryStream data = new MemoryStream();
			byte[] chunk = new byte[8192];
			int read;
			try { while ((read = source.Read(chunk, 0, chunk.Length)) > 0) data.Write(chunk, 0, read); }
			finally { source.Close(); }
			return data.ToArray();
		}

		/// <summary>Writes the text to the file, appended or not.</summary>
		public static void i(string text, string file, bool append)
		{
			if (append) File.AppendAllText(file, text);
			else File.WriteAllText(file, text);
		}

		/// <summary>A free file name beside an existing one in the folder: "name (1).ext", "name (2).ext" ...</summary>
		public static string i(string file, string folder)
		{
			string name = Path.GetFileNameWithoutExtension(file), extension = Path.GetExtension(file);
			string candidate = file;
			for (int n = 1; File.Exists(candidate) || Directory.Exists(candidate); n++) candidate = Path.Combine(folder ?? "", name + " (" + n + ")" + extension);
			return candidate;
		}

		/// <summary>Keeps downloaded data: in the file when one is named, else as the FileData output (base64).</summary>
		public static void j(CommandArguments args, byte[] data, string file)
		{
			if (IsNullOrEmpty(file)) args.SetProperty("FileData", ToBase64(data));
			else File.WriteAllBytes(file, data ?? new byte[0]);
		}

		/// <summary>The input as an integer; an input that is not one is an error of the category.</summary>
		public static int e(CommandArguments args, string name, string category)
		{
			int value;
			if (!int.TryParse((args.GetVariable(name) ?? "").Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value))
				throw new CompileException(category, "The input '" + name + "' must be an integer: " + args.GetVariable(name));
			return value;
		}

		/// <summary>The text as a JSON string (quoted, escaped).</summary>
		public static string QuoteJson(string text)
		{
			if (text == null) return "null";
			StringBuilder quoted = new StringBuilder("\"");
			foreach (char c in text)
			{
				switch (c)
				{
					case '"': quoted.Append("\\\""); break;
					case '\\': quoted.Append("\\\\"); break;
					case '\n': quoted.Append("\\n"); break;
					case '\r': quoted.Append("\\r"); break;
					case '\t': quoted.Append("\\t"); break;
					default:
						if (c < ' ') quoted.Append("\\u").Append(((int)c).ToString("x4"));
						else quoted.Append(c);
						break;
				}
			}
			return quoted.Append('"').ToString();
		}

		/// <summary>A JSON value: the text quoted as a string when asked, else as it is (a number or literal).</summary>
		public static string sx(string text, bool quote) { return quote ? QuoteJson(text) : text; }

		/// <summary>The text split at the character, the pieces trimmed or not.</summary>
		public static string[] jC(string text, bool trim, char separator)
		{
			string[] pieces = (text ?? "").Split(separator);
			if (trim) for (int i = 0; i < pieces.Length; i++) pieces[i] = pieces[i].Trim();
			return pieces;
		}

		/// <summary>Whether the text holds the part, case ignored or not.</summary>
		public static bool jW(string text, string part, bool ignoreCase)
		{
			return text != null && part != null && text.IndexOf(part, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal) >= 0;
		}

		/// <summary>The text percent-encoded (RFC 3986: all but the unreserved characters).</summary>
		public static string Gm(string text) { return text == null ? null : Uri.EscapeDataString(text); }

		/// <summary>Copies the values of one item into another (keeping values already there when asked).</summary>
		public static void jL(BuilderState from, BuilderState to, bool keepExisting)
		{
			foreach (string name in from.GetNames())
			{
				if (keepExisting && to.GetIndex(name) > 0) continue;
				to.Remove(name);
				foreach (string value in from.GetValues(name)) to.AddValue(name, value);
			}
		}

		private static readonly Random nonces = new Random();

		/// <summary>A new nonce (random digits).</summary>
		public static string i()
		{
			lock (nonces) return nonces.Next().ToString() + nonces.Next().ToString();
		}

		/// <summary>The text percent-encoded (RFC 3986) when asked, else as it is.</summary>
		public static string sd(string text, bool encode) { return encode ? Gm(text) : text; }

		/// <summary>The values of the item whose names match the pattern ("param:*"), under the rest of their names.</summary>
		public static NameValueStore UZ(BuilderState item, string pattern)
		{
			string prefix = pattern.TrimEnd('*');
			NameValueStore values = new NameValueStore();
			foreach (string name in item.GetNames())
				if (name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) values.s(name.Substring(prefix.Length), item.GetValue(name));
			return values;
		}

		public static string Format(string format, object first, object second, object third) { return string.Format(format, first, second, third); }

		/// <summary>
		/// The text with the values of the named parameters hidden: "name=value" in a URL or form,
		/// and "name": "value" in a JSON body.
		/// </summary>
		public static string j(ValueList<string> names, string text, string host, bool body)
		{
			if (IsNullOrEmpty(text) || names == null) return text;
			foreach (string name in names)
			{
				if (IsNullOrEmpty(name)) continue;
				text = System.Text.RegularExpressions.Regex.Replace(text, "(?i)(\\b" + System.Text.RegularExpressions.Regex.Escape(name) + "=)[^&\\s]*", "$1[redacted]");
				if (body) text = System.Text.RegularExpressions.Regex.Replace(text, "(?i)(\"" + System.Text.RegularExpressions.Regex.Escape(name) + "\"\\s*:\\s*\")[^\"]*", "$1[redacted]");
			}
			return text;
		}
	}

	/// <summary>Comparisons of names.</summary>
	internal static partial class ByteEncoding
	{
		/// <summary>Whether the two names are the same.</summary>
		public static bool Qt(string first, string second) { return string.Equals(first, second); }
	}

	internal static class HttpCollectionExtensions
	{
		/// <summary>Sets the item at the index.</summary>
		public static void i<T>(this ItemCollection<T> list, T value, int index) { list[index] = value; }

		/// <summary>The UTF-8 text the buffer holds, the buffer emptied but for the bytes of a character not yet complete.</summary>
		public static string W(this ByteBuffer buffer)
		{
			byte[] bytes = buffer.h();
			int cut = bytes.Length, back = 0;
			while (back < 3 && cut - back - 1 >= 0 && (bytes[cut - back - 1] & 0xC0) == 0x80) back++;
			if (cut - back - 1 >= 0)
			{
				byte lead = bytes[cut - back - 1];
				int need = lead >= 0xF0 ? 3 : lead >= 0xE0 ? 2 : lead >= 0xC0 ? 1 : 0;
				if (need > back) cut = cut - back - 1;
			}
			string text = Encoding.UTF8.GetString(bytes, 0, cut);
			buffer.X();
			byte[] rest = new byte[bytes.Length - cut];
			Array.Copy(bytes, cut, rest, 0, rest.Length);
			buffer.a(rest);
			return text;
		}

		/// <summary>Appends the first count bytes.</summary>
		public static void d(this ByteBuffer buffer, byte[] bytes, int count)
		{
			for (int k = 0; k < count; k++) buffer.d(bytes[k]);
		}

		/// <summary>Holds the first count bytes instead of its content.</summary>
		public static void X(this ByteBuffer buffer, byte[] bytes, int count)
		{
			buffer.X();
			for (int k = 0; k < count; k++) buffer.d(bytes[k]);
		}

		/// <summary>The index of the character at or after the start in the buffer's text, or -1.</summary>
		public static int kk(this ByteBuffer buffer, char c, int start) { return buffer.l().IndexOf(c, start); }

		/// <summary>Appends a part of the bytes.</summary>
		public static void r(this ByteBuffer buffer, byte[] data, int offset, int length)
		{
			for (int k = 0; k < length; k++) buffer.d(data[offset + k]);
		}
	}
}

namespace ODataProvider
{
	/// <summary>The reader a REST response's content is handed to, as it arrives.</summary>
	internal interface IMetadataContentSink
	{
		/// <summary>The URL of the request.</summary>
		void tD(string url);
		/// <summary>Whether the response headers are read from the request handler.</summary>
		void tv(bool value);
		/// <summary>The request handler.</summary>
		void tJ(HttpRequestHandler handler);
		/// <summary>The charset, the content type and the OData version of the response.</summary>
		void tn(string charset);
		void tf(string contentType);
		void tt(string version);
		/// <summary>The next characters of the body.</summary>
		void gx(char[] buffer, int offset, int count);
		/// <summary>Whether the reader has all it wants (the rest of the transfer is stopped).</summary>
		bool fy();
		/// <summary>The body is complete.</summary>
		void fo();
	}
}

namespace ODataProvider
{
	/// <summary>Runs a request handler with a method and keeps the body of the response.</summary>
	internal class HttpExecutor : IHeaderSink, IBodySink
	{
		private readonly MemoryStream body = new MemoryStream();

		/// <summary>The body of the response to the request the handler holds, sent with the method.</summary>
		public byte[] h(HttpRequestHandler handler, string method)
		{
			handler.SetListener(this);
			try { handler.ExecuteMethod(StringHelper.IsNullOrEmpty(method) ? "get" : method.ToLower()); }
			finally { handler.Reset(); }
			ByteStream file = handler.GetRequest().ResponseFile;
			if (file != null) using (file) file.gI(this.body.ToArray(), 0, (int)this.body.Length);
			return this.body.ToArray();
		}

		/// <summary>The body of the last response as UTF-8 text.</summary>
		public string N() { return Encoding.UTF8.GetString(this.body.ToArray()); }

		/// <summary>The body of the response to the request, sent with the method, as UTF-8 text.</summary>
		/// <summary>The body of a POST (the digest request of the REST service).</summary>
		public string P(HttpRequestHandler handler) { return N(handler, "POST"); }

		/// <summary>The body of the response to the method, as text in the charset (UTF-8 when none is given).</summary>
		public string m(HttpRequestHandler handler, string method, string charset)
		{
			byte[] data = h(handler, method);
			return (StringHelper.IsNullOrEmpty(charset) ? Encoding.UTF8 : Encoding.GetEncoding(charset)).GetString(data ?? new byte[0]);
		}

		public string N(HttpRequestHandler handler, string method)
		{
			this.h(handler, method);
			return this.N();
		}

		public void OnData(int direction, long total, int kind, byte[] data)
		{
			if (direction == 1) this.body.Write(data, 0, data.Length);
		}

		public void OnInfo(string text, int code, string detail) { }
		public void OnWarning(int code, string text) { }
		public void OnErrorMessage(int code, string text) { }
		public void OnHeader(string name, string value) { }
		public void OnRedirect(string url, bool[] follow) { }
		public void OnCookie(string name, string value, string expires, string domain, string path, bool secure) { }
		public void OnStatus(int code, string text) { }
		public void OnResponseStatus(string version, int code, string text) { }
		public void OnRequestStage(int stage) { }
		public void OnCompleted(int stage) { }
		public void OnLogLine(string line) { }
		public void OnResponseStored(byte[] data, string text, string contentType, string extra, bool[] accept) { }
		public void OnAuthentication(int level, string message, string kind) { }
	}
}

namespace ODataProvider
{
	/// <summary>Cookies given as "name=value; name=value" text: their names (c) and values (m).</summary>
	internal sealed class CookieSet
	{
		private readonly List<string> names = new List<string>();
		private readonly List<string> values = new List<string>();

		public static CookieSet a(string text)
		{
			CookieSet cookies = new CookieSet();
			foreach (string pair in (text ?? "").Split(';'))
			{
				int equals = pair.IndexOf('=');
				if (equals <= 0) continue;
				cookies.names.Add(pair.Substring(0, equals).Trim());
				cookies.values.Add(pair.Substring(equals + 1).Trim());
			}
			return cookies;
		}

		public string[] c() { return this.names.ToArray(); }
		public string[] m() { return this.values.ToArray(); }
	}
}

namespace ODataProvider
{
	/// <summary>Path constants of the download operations: Separators.Slash the separator a server-relative path starts with.</summary>
	internal static class PathConstants
	{
		internal static class Separators
		{
			internal const string Slash = "/";
		}
	}
}

namespace ODataProvider
{
	/// <summary>The base of the protocol requests (RequestBase); its requests name all their members themselves.</summary>
	internal abstract class ProtocolBase
	{
	}
}

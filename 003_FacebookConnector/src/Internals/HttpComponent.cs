using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace FacebookConnector
{
	/// <summary>
	/// The request as the older request client (HttpTestClient) drives it: made with a listener, it takes
	/// its settings one by one and sends itself. mq reads or sets a setting ("Name" or "Name=value":
	/// UserAgent, Authorization, HTTPVersion, ProxyAuthorization are sent; SentHeaders gives the headers
	/// sent); mr sets the URL (as GT), i gives it; mm the method; q the content type (as Pn) and q() the
	/// answer's body; mg the body, mu a stream to send when there is none; h adds a cookie, mP the other
	/// header lines; mc/me the user and password, X the auth scheme (0 basic, 1 digest, 2 proprietary,
	/// 3 none, 4 NTLM, 5 negotiate; t/W/V give them back); mJ the timeout in seconds, ml follow redirects
	/// (0 never); mK the most bytes of the answer kept (0 all); mS a file the answer is written to.
	/// D sets the proxy and its port, md/mX its user and password, mo its scheme, mI its TLS mode, mb the
	/// system proxy; N() clears the firewall, A/N(port)/Z/y set its host, port, user and password and t its
	/// type (0 none, 1 tunnel; 2 SOCKS4 and 3 SOCKS5 are refused). mt sends a GET, mA a HEAD, my a PUT,
	/// mv the method set; then R is the status line, y() the answer's header lines, b() the body sent.
	/// The listener is told the status line, each cookie the answer sets and the server's certificate
	/// (whose acceptance it may change).
	/// </summary>
	internal sealed partial class HttpRequest : IDisposable
	{
		private readonly IConnectionListener listener;
		private readonly Hashtable settings = new Hashtable(StringComparer.OrdinalIgnoreCase);
		private readonly List<KeyValuePair<string, string>> cookies = new List<KeyValuePair<string, string>>();
		private string verb = "GET", user, password, otherHeaders, localFile, extra;
		private int authScheme, timeoutSeconds = 60, redirects = 1, limit;
		private bool keepRequest, systemProxy;
		private Stream upload;
		private byte[] postData, sentBody, answer;
		private string proxyHost, proxyUser, proxyPassword;
		private int proxyPort = 80, proxyScheme, proxyTls;
		private string firewallHost, firewallUser, firewallPassword;
		private int firewallPort, firewallType;
		private string statusLine = "", answerHeaders = "", sentHeaders = "";

		public HttpRequest(IConnectionListener listener) : this((IParameterBag)null)
		{
			this.listener = listener;
		}

		public string mq(string setting)
		{
			int equals = setting.IndexOf('=');
			if (equals < 0)
			{
				string name = setting.Trim();
				if (StringOps.EqualsIgnoreCase(name, "SentHeaders")) return sentHeaders;
				return settings[name] as string ?? "";
			}
			settings[setting.Substring(0, equals).Trim()] = setting.Substring(equals + 1).Trim().Trim('"');
			return "";
		}

		public void b(bool value) { keepRequest = value; }
		public byte[] b() { return sentBody; }
		public void mr(string url) { GT(url); }
		public string i() { return Url; }
		public void mm(string method) { verb = method; }
		public void q(string contentType) { Pn(contentType); }
		public byte[] q() { return answer; }
		public string C() { return ContentType; }
		public void mg(byte[] data) { postData = data; }
		public void mu(Stream stream) { upload = stream; }
		public void h(string name, string value) { cookies.Add(new KeyValuePair<string, string>(name, value)); }
		public void mP(string headers) { otherHeaders = headers; }
		public void mc(string value) { user = value; }
		public void me(string value) { password = value; }
		public string t() { return user; }
		public string W() { return password; }
		public void X(int scheme) { authScheme = scheme; }
		public int V() { return authScheme; }
		public void mJ(int seconds) { timeoutSeconds = seconds; }
		public void ml(int follow) { redirects = follow; }
		public void mK(int bytes) { limit = bytes; }
		public void mS(string file) { localFile = file; }
		public void mH(string value) { extra = value; }
		public void D(string host, int port) { proxyHost = host; proxyPort = port; }
		public void md(string value) { proxyUser = value; }
		public void mX(string value) { proxyPassword = value; }
		public void mo(int scheme) { proxyScheme = scheme; }
		public void mI(int mode) { proxyTls = mode; }
		public void mb(bool value) { systemProxy = value; }
		public void N() { firewallHost = firewallUser = firewallPassword = null; firewallPort = firewallType = 0; }
		public void A(string host) { firewallHost = host; }
		public void N(int port) { firewallPort = port; }
		public void Z(string value) { firewallUser = value; }
		public void y(string value) { firewallPassword = value; }
		public void t(int type) { firewallType = type; }
		public string y() { return answerHeaders; }
		public string R() { return statusLine; }
		public void mt(string url) { Send("GET", url); }
		public void mA(string url) { Send("HEAD", url); }
		public void my(string url) { Send("PUT", url); }
		public void mv(string url) { Send(verb.ToUpperInvariant(), url); }

		public void Dispose()
		{
			answer = null;
			upload = null;
		}

		private void Send(string method, string url)
		{
			GT(url);
			HttpWebRequest web = (HttpWebRequest)WebRequest.Create(url);
			web.Method = method;
			web.AllowAutoRedirect = redirects != 0;
			web.CookieContainer = new CookieContainer();
			if (timeoutSeconds > 0) web.Timeout = web.ReadWriteTimeout = timeoutSeconds * 1000;
			if (mq("HTTPVersion") == "1.0") web.ProtocolVersion = System.Net.HttpVersion.Version10;
			string agent = mq("UserAgent");
			if (agent.Length > 0) web.UserAgent = agent;
			foreach (KeyValuePair<string, string> cookie in cookies) web.CookieContainer.Add(web.RequestUri, new Cookie(cookie.Key, cookie.Value));
			string authorization = mq("Authorization");
			if (authorization.Length > 0) web.Headers[HttpRequestHeader.Authorization] = authorization;
			else if (!string.IsNullOrEmpty(user) && authScheme == 0) web.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
			else if (!string.IsNullOrEmpty(user) && authScheme != 3) web.Credentials = new NetworkCredential(user, password);
			else if (authScheme == 4 || authScheme == 5) web.UseDefaultCredentials = true;
			if (!string.IsNullOrEmpty(otherHeaders))
			{
				foreach (string line in otherHeaders.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries))
				{
					int colon = line.IndexOf(':');
					if (colon > 0) Header(web, line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim());
				}
			}
			UseProxy(web);
			web.ServerCertificateValidationCallback = Certificate;
			byte[] body = postData;
			if ((body == null || body.Length == 0) && upload != null)
			{
				MemoryStream copy = new MemoryStream();
				upload.CopyTo(copy);
				body = copy.ToArray();
			}
			if (!string.IsNullOrEmpty(ContentType)) web.ContentType = ContentType;
			sentBody = body;
			sentHeaders = method + " " + url + "\r\n" + web.Headers;
			if (body != null && body.Length > 0 && method != "GET" && method != "HEAD")
			{
				web.ContentLength = body.Length;
				using (Stream stream = web.GetRequestStream()) stream.Write(body, 0, body.Length);
			}
			HttpWebResponse response;
			try
			{
				response = (HttpWebResponse)web.GetResponse();
			}
			catch (WebException e)
			{
				response = e.Response as HttpWebResponse;
				if (response == null) throw new HttpClientException(e);
			}
			using (response)
			{
				Read(response);
			}
		}

		private void Read(HttpWebResponse response)
		{
			string version = response.ProtocolVersion.ToString(2);
			int code = (int)response.StatusCode;
			statusLine = "HTTP/" + version + " " + code + " " + response.StatusDescription;
			StringBuilder lines = new StringBuilder();
			foreach (string name in response.Headers.AllKeys)
			{
				foreach (string value in response.Headers.GetValues(name) ?? new string[0]) lines.Append(name).Append(": ").Append(value).Append("\r\n");
			}
			answerHeaders = lines.ToString();
			MemoryStream body = new MemoryStream();
			using (Stream stream = response.GetResponseStream())
			{
				if (stream != null) stream.CopyTo(body);
			}
			answer = body.ToArray();
			if (limit > 0 && answer.Length > limit) Array.Resize(ref answer, limit);
			if (!string.IsNullOrEmpty(localFile)) File.WriteAllBytes(localFile, answer);
			if (listener != null)
			{
				listener.OnStartTransfer(version, code, response.StatusDescription);
				foreach (Cookie cookie in response.Cookies)
				{
					string expires = cookie.Expires == DateTime.MinValue ? "" : cookie.Expires.ToUniversalTime().ToString("R", CultureInfo.InvariantCulture);
					listener.OnConnected(cookie.Name, cookie.Value, expires, cookie.Domain, cookie.Path, cookie.Secure);
				}
			}
			if (code >= 400) throw new HttpClientException("HTTP protocol error. " + code + " " + response.StatusDescription + ".");
		}

		private void UseProxy(HttpWebRequest web)
		{
			if (!string.IsNullOrEmpty(firewallHost) && firewallType != 0)
			{
				if (firewallType != 1) throw new HttpClientException("SOCKS firewalls are not supported: use a tunnelling firewall or a proxy.");
				web.Proxy = Proxy(firewallHost, firewallPort, firewallUser, firewallPassword);
				return;
			}
			if (systemProxy)
			{
				web.Proxy = WebRequest.GetSystemWebProxy();
			}
			else if (!string.IsNullOrEmpty(proxyHost))
			{
				web.Proxy = Proxy(proxyHost, proxyPort, proxyUser, proxyPassword);
			}
			string proxyAuthorization = mq("ProxyAuthorization");
			if (proxyAuthorization.Length > 0) web.Headers["Proxy-Authorization"] = proxyAuthorization;
		}

		private static WebProxy Proxy(string host, int port, string proxyUserName, string proxyUserPassword)
		{
			WebProxy proxy = new WebProxy(host, port);
			if (!string.IsNullOrEmpty(proxyUserName)) proxy.Credentials = new NetworkCredential(proxyUserName, proxyUserPassword);
			return proxy;
		}

		private static void Header(HttpWebRequest web, string name, string value)
		{
			switch (name.ToLowerInvariant())
			{
				case "accept": web.Accept = value; break;
				case "content-type": web.ContentType = value; break;
				case "referer": web.Referer = value; break;
				case "user-agent": web.UserAgent = value; break;
				case "host": web.Host = value; break;
				case "expect": web.Expect = value; break;
				case "connection": if (StringOps.EqualsIgnoreCase(value, "close")) web.KeepAlive = false; break;
				case "if-modified-since": web.IfModifiedSince = DateTime.Parse(value, CultureInfo.InvariantCulture); break;
				case "content-length": break;
				default: web.Headers[name] = value; break;
			}
		}

		private bool Certificate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
		{
			bool[] accept = { errors == SslPolicyErrors.None };
			if (listener != null && certificate != null)
			{
				listener.OnConnected(certificate.GetRawCertData(), certificate.Subject, certificate.Issuer, errors.ToString(), accept);
			}
			return accept[0];
		}
	}
}

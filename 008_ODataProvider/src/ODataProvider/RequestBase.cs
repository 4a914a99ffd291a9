/*
 * Holds the settings of one HTTP request in an abstract base class whose subclasses do the actual
 * exchange through the abstract read and prepare members. Configure copies values out of a
 * CommandArguments set into plain fields, checking the url, header counts and HTTP version on the
 * way. Each verb method then stores Method, and optionally Url, before calling the subclass's
 * PrepareRequest and returning its ReadText result. All fields are mutable shared state between
 * these calls, and Reset clears only the per-request parts such as headers, cookies, data and form
 * fields.
 */
using System;
using System.IO;

// It's too much trouble figuring out how to turn off warnings for individual warnings in .NET,
// so we're just going to turn them off all together here.
#pragma warning disable 108 //hides inherited member
#pragma warning disable 109 //does not hide inherited member
#pragma warning disable 162 //unreachable code
#pragma warning disable 219 //assigned but never used
#pragma warning disable 414 //assigned but never used
#pragma warning disable 168 //assigned but never used

    namespace ODataProvider
    {

internal abstract class RequestBase : ProtocolBase
	{
		protected internal CommandArguments Parameters;
		/// <summary>
		/// Subclasses supply the transport. Every verb method below calls PrepareRequest and then
		/// ReadText, so these two must work as a pair once Method and Url are set.
		/// </summary>
		protected internal abstract void PrepareRequest();
		public abstract void SetHeader(string name, string value);
		public abstract string GetRawResponse();
		public abstract string GetErrorText();
		public abstract int GetStatusCode();
		public abstract string ReadContentType();
		public abstract string ReadText();
		public abstract byte[] ReadBytes();
		public abstract Stream OpenStream();
		protected internal string Url = null;
		protected internal NameValueStore Headers = new NameValueStore();
		/// <summary>
		/// HeaderNames and HeaderValues are parallel arrays: the value at each index belongs to the
		/// name at the same index, and Configure also passes each pair to Headers.
		/// </summary>
		protected internal string[] HeaderNames = null;
		protected internal string[] HeaderValues = null;
		protected internal string[] InternalConfig = null;
		protected internal string User = null;
		protected internal string Password = null;
		protected internal string DefaultValue = "";
		protected internal string KerberosSpn = "";
		protected internal string KerberosRealm = "";
		protected internal string KerberosKdc = "";
		protected internal string ProxyServer = null;
		protected internal string ProxyAuto = "false";
		/// <summary>
		/// Port fields start at -1 and are only replaced by Configure when a proxy or firewall
		/// server is actually given.
		/// </summary>
		protected internal int ProxyPort = -1;
		protected internal string ProxyUser = null;
		protected internal string ProxyPassword = null;
		protected internal string ProxyDefault = null;
		protected internal string ProxyAuthToken = null;
		protected internal string ProxySslType = "auto";
		protected internal string FirewallServer = null;
		protected internal int FirewallPort = -1;
		protected internal string FirewallUser = null;
		protected internal string FirewallPassword = null;
		protected internal string FirewallType = null;
		protected internal NameValueStore Cookies = new NameValueStore();
		protected internal int Timeout = 60;
		protected internal string ContentType = null;
		protected internal string Data = null;
		protected internal string IfModifiedSince = null;
		protected internal string Method = null;
		protected internal string CacheControl = null;
		protected internal byte[] RawBody = null;
		protected internal bool FollowRedirects = true;
		protected internal NameValueStore ResponseHeaders = new NameValueStore();
		protected internal NameValueStore ExtraHeaders = new NameValueStore();
		/// <summary>
		/// Response buffers start as empty arrays rather than null.
		/// </summary>
		protected internal byte[] ResponseBytes = new byte[0];
		protected internal byte[] ResponseContent = new byte[0];
		protected internal NameValueStore FormFields = new NameValueStore();
		protected internal string ContentEncoding = null;
		protected internal byte[] UploadData = null;
		protected internal string HttpVersion = "1.1";
		protected internal string EncodingType = "URL";
		protected internal string RecordToFile = null;
		protected internal bool Enabled = true;
		protected internal string Charset = "utf-8";
		protected internal string Referer = null;
		protected internal string Accept = "";
		protected internal string AcceptLanguage = "";
		protected internal string Authorization = null;
		protected internal IHeaderSink Callback = null;
		protected internal string LogFile = null;
		protected internal int Verbosity = 1;
		protected internal string ConnectionId = null;
		protected internal string CertificatePath = null;
		protected internal bool UseManagedSecurityApi = false;
		public RequestBase() { }
		/// <summary>
		/// Runs Configure straight away, so any exception it throws (bad url, header count
		/// mismatch, unknown HTTP version) escapes from the constructor.
		/// </summary>
		public RequestBase(CommandArguments args)
		{
			Parameters = args;
			this.Configure(args);
		}
		/// <summary>
		/// The result is built from the literal "&amp;" and "=" strings and StringHelper.UrlEncode
		/// of each value, so only values are encoded and keys go in as they are. The "&amp;" is
		/// skipped while builder.X() returns zero.
		/// </summary>
		protected internal string BuildQueryString(NameValueStore values)
		{
			CamlStringBuilder builder = new CamlStringBuilder();
			KeyEnumerator keys = values.i();
			string result;
			while (keys.Dn())
			{
				string key = (string)keys.DS();
				if (builder.X() > 0)
				{
					builder.vQ("&");
				}
				builder.vQ(key);
				builder.vQ("=");
				builder.vQ(StringHelper.UrlEncode((string)values.r(key)));
			}
			result = builder.ToString();
			return result;
		}
		/// <summary>
		/// Fields are assigned in order and nothing is rolled back, so if a later check throws, the
		/// fields set before it keep their new values.
		/// </summary>
		protected internal void Configure(CommandArguments args)
		{
			Parameters = args;
			Url = args.GetVariable("url");
			if (Url != null)
			{
				// Only http and https urls are accepted.
				if (!Url.ToLower().StartsWith("http://") && !Url.ToLower().StartsWith("https://"))
					throw (ErrorFactory2.Create("HttpException", "The url must begin with http:// or https://"));
			}
			User = args.GetVariable("user");
			Password = args.GetVariable("password");
			DefaultValue = args.GetVariable("");
			KerberosSpn = args.GetVariable("kerberosspn");
			KerberosRealm = args.GetVariable("kerberosrealm");
			KerberosKdc = args.GetVariable("kerberoskdc");
			// For each matching key, 7 is the length of "cookie:", so a key "cookie:session" is
			// handed on with the name "session" and the key's own value.
			string[] cookieKeys = Parameters.GetVariables().GetValues("cookie:*");
			if (cookieKeys != null)
			{
				for (int index = 0; index < cookieKeys.Length; index++)
				{
					string key = cookieKeys[index];
					this.Cookies.s(TextHelper.Substring(key, 7), Parameters.GetVariable(key));
				}
			}
			// InternalConfig keeps its previous value, null by default, unless the index lookup is
			// above zero. The array is then sized from the count and filled one entry per index.
			if (args.GetVariableIndex("internalconfig") > 0)
			{
				int configCount = args.GetVariables().GetIndex("internalconfig");
				InternalConfig = new string[configCount];
				for (int index = 0; index < configCount; index++)
				{
					InternalConfig[index] = args.GetVariableAt("internalconfig", index);
				}
			}
			RecordToFile = args.GetVariable("recordtofile");
			if (args.GetVariableIndex("header:name") > 0)
			{
				int nameCount = args.GetVariables().GetIndex("header:name");
				int valueCount = args.GetVariableIndex("header:value");
				// The check runs before any array is allocated, so a mismatch throws
				// ClientException and leaves the earlier HeaderNames and HeaderValues in place.
				if (nameCount != valueCount)
				{
					throw new ClientException("Mismatch between header:name and header:value parameters");
				}
				HeaderNames = new string[nameCount];
				HeaderValues = new string[valueCount];
				for (int index = 0; index < nameCount; index++)
				{
					string name = args.GetVariableAt("header:name", index);
					string value = args.GetVariableAt("header:value", index);
					HeaderNames[index] = name;
					HeaderValues[index] = value;
					Headers.s(name, value);
				}
			}
			string timeout = args.GetVariable("timeout");
			// With no timeout argument the field keeps its current value, 60 seconds by default.
			if (!StringHelper.IsNullOrEmpty(timeout))
			{
				this.Timeout = StringHelper.e(args, "timeout", "http");
			}
			ProxyServer = args.GetVariable("proxy_server");
			ProxyAuto = args.GetVariable("proxy_auto");
			// An empty proxy_auto becomes "false". Other values are lowercased, so "TRUE" and
			// "true" both count as the automatic case below.
			if (StringHelper.IsNullOrEmpty(ProxyAuto))
			{
				ProxyAuto = "false";
			}
			else
			{
				ProxyAuto = ProxyAuto.ToLower();
			}
			// When no proxy server is given, or proxy_auto is "true", the port, credentials and
			// SSL type are not read at all and keep their current values.
			if (StringHelper.IsNullOrEmpty(ProxyServer) || ProxyAuto.Equals("true")) { }
			else
			{
				this.ProxyPort = StringHelper.e(args, "proxy_port", "http");
				ProxyUser = args.GetVariable("proxy_user");
				ProxyPassword = args.GetVariable("proxy_password");
				ProxyAuthToken = args.GetVariable("proxy_authtoken");
				ProxyDefault = args.GetVariable("");
				string sslType = args.GetVariable("proxy_ssltype");
				// ProxySslType is replaced only by a non-null argument, so it stays "auto"
				// otherwise.
				if (sslType != null)
				{
					ProxySslType = sslType;
				}
			}
			string firewallServer = args.GetVariable("firewall_server");
			// Called even when the argument is null or empty, so a missing firewall_server clears
			// any previously set server. The port, user, password and type are only read when a
			// server is present.
			this.SetFirewallServer(firewallServer);
			if (!StringHelper.IsNullOrEmpty(firewallServer))
			{
				this.SetFirewallPort(StringHelper.e(args, "firewall_port", "http"));
				SetFirewallUser(args.GetVariable("firewall_user"));
				this.SetFirewallPassword(args.GetVariable("firewall_password"));
				this.SetFirewallType(args.GetVariable("firewall_type"));
			}
			Method = args.GetVariable("method");
			string followRedirects = args.GetVariable("followredirects");
			// A missing or empty followredirects keeps redirects on. Any other value is decided by
			// BooleanParser.IsTrue.
			if (StringHelper.IsNullOrEmpty(followRedirects))
			{
				FollowRedirects = true;
			}
			else
			{
				FollowRedirects = BooleanParser.IsTrue(args.GetVariable("followredirects"));
			}
			IfModifiedSince = args.GetVariable("ifmodifiedsince");
			ContentType = args.GetVariable("contenttype");
			// SetBody ignores null or empty input, so a missing data argument leaves Data as it
			// was rather than clearing it.
			this.SetBody(args.GetVariable("data"));
			SetHttpVersion(args.GetVariable(""));
			EncodingType = args.GetVariable("enctype");
			// A missing enctype falls back to "URL", the same as the field default.
			if (StringHelper.IsNullOrEmpty(EncodingType))
			{
				EncodingType = "URL";
			}
			string referer = args.GetVariable("referer");
			if (!StringHelper.IsNullOrEmpty(referer))
			{
				Referer = referer;
			}
			string charset = args.GetVariable("charset");
			if (!StringHelper.IsNullOrEmpty(charset))
			{
				Charset = charset;
			}
			// logfile and connectionid are only read when verbosity is given. If verbosity does
			// not parse, ToInt is passed 1, the field's default, as its second argument.
			if (!StringHelper.IsNullOrEmpty(args.GetVariable("verbosity")))
			{
				LogFile = args.GetVariable("logfile");
				Verbosity = StringHelper.ToInt(args.GetVariable("verbosity"), 1);
				ConnectionId = args.GetVariable("connectionid");
			}
			UseManagedSecurityApi = StringHelper.ToBool(args.GetVariable("UseManagedSecurityAPI"), false);
		}
		public void AddFormField(string name, string value)
		{
			FormFields.s(name, value);
		}
		public void SetCallback(IHeaderSink sink)
		{
			Callback = sink;
		}
		public void AddHeader(string name, string value)
		{
			Headers.s(name, value);
		}
		/// <summary>
		/// Each verb overload sets Method to a lowercase verb, plus Url in the overloads that take
		/// one, before PrepareRequest so the subclass sees them. The overloads without a url reuse
		/// the current Url. Method stays set after the call.
		/// </summary>
		public string Get()
		{
			Method = "get";
			this.PrepareRequest();
			return ReadText();
		}
		public string Get(string url)
		{
			Url = url;
			Method = "get";
			this.PrepareRequest();
			return ReadText();
		}
		public string Post()
		{
			Method = "post";
			this.PrepareRequest();
			return ReadText();
		}
		public string Post(string url)
		{
			Url = url;
			Method = "post";
			this.PrepareRequest();
			return ReadText();
		}
		public string Put()
		{
			Method = "put";
			this.PrepareRequest();
			return ReadText();
		}
		public string Put(string url)
		{
			Url = url;
			Method = "put";
			this.PrepareRequest();
			return ReadText();
		}
		public string Delete()
		{
			Method = "delete";
			this.PrepareRequest();
			return ReadText();
		}
		public string Delete(string url)
		{
			Url = url;
			Method = "delete";
			this.PrepareRequest();
			return ReadText();
		}
		public string Head()
		{
			Method = "head";
			this.PrepareRequest();
			return ReadText();
		}
		public string Head(string url)
		{
			Url = url;
			Method = "head";
			this.PrepareRequest();
			return ReadText();
		}
		/// <summary>
		/// Upload follows the same sequence with the method name "upload".
		/// </summary>
		public string Upload(string url)
		{
			Url = url;
			Method = "upload";
			this.PrepareRequest();
			return ReadText();
		}
		/// <summary>
		/// Only the per-request collections and Data are cleared. Url, Method, credentials, proxy,
		/// firewall, timeout and the response stores are left untouched.
		/// </summary>
		public void Reset()
		{
			// New stores are created rather than reused, so any store obtained earlier from
			// GetHeaders or GetCookies keeps its old contents.
			Headers = new NameValueStore();
			HeaderNames = null;
			HeaderValues = null;
			this.Cookies = new NameValueStore();
			Data = null;
			FormFields = new NameValueStore();
		}
		/// <summary>
		/// Returns the live store, not a copy.
		/// </summary>
		public NameValueStore GetResponseHeaders()
		{
			return ResponseHeaders;
		}
		public NameValueStore GetExtraHeaders()
		{
			return ExtraHeaders;
		}
		public string GetAccept()
		{
			return Accept;
		}
		public string GetAcceptLanguage()
		{
			return AcceptLanguage;
		}
		public string GetHttpVersion()
		{
			return HttpVersion;
		}
		/// <summary>
		/// null means the default "1.1", and "1" is accepted as "1.0". Any other text, for example
		/// "2", throws ClientException and leaves HttpVersion unchanged.
		/// </summary>
		public void SetHttpVersion(string value)
		{
			if (value == null)
			{
				HttpVersion = "1.1";
			}
			else if (value.Equals("1.0") || value.Equals("1"))
			{
				HttpVersion = "1.0";
			}
			else if (value.Equals("1.1"))
			{
				HttpVersion = "1.1";
			}
			else
			{
				throw new ClientException("Unknown HTTP Protocol version: " + value);
			}
		}
		public string GetUrl()
		{
			return Url;
		}
		public void SetUrl(string value)
		{
			Url = value;
		}
		/// <summary>
		/// Stores the caller's object itself, so later changes made through either reference are
		/// shared.
		/// </summary>
		public void SetHeaders(NameValueStore value)
		{
			Headers = value;
		}
		public NameValueStore GetHeaders()
		{
			return Headers;
		}
		public string GetUser()
		{
			return User;
		}
		public void SetUser(string value)
		{
			User = value;
		}
		public string GetPassword()
		{
			return Password;
		}
		public void SetPassword(string value)
		{
			Password = value;
		}
		public string GetDefaultValue()
		{
			return DefaultValue;
		}
		public void SetDefaultValue(string value)
		{
			DefaultValue = value;
		}
		public string GetProxyServer()
		{
			return ProxyServer;
		}
		public void SetProxyServer(string value)
		{
			ProxyServer = value;
		}
		public void SetProxyPort(int value)
		{
			this.ProxyPort = value;
		}
		public int GetProxyPort()
		{
			return this.ProxyPort;
		}
		public void SetProxyUser(string value)
		{
			ProxyUser = value;
		}
		public string GetProxyUser()
		{
			return ProxyUser;
		}
		public void SetProxyPassword(string value)
		{
			ProxyPassword = value;
		}
		public string GetProxyPassword()
		{
			return ProxyPassword;
		}
		public void SetProxyDefault(string value)
		{
			ProxyDefault = value;
		}
		public string GetProxyDefault()
		{
			return ProxyDefault;
		}
		public void SetProxyAuthToken(string value)
		{
			ProxyAuthToken = value;
		}
		public string GetProxyAuthToken()
		{
			return ProxyAuthToken;
		}
		public void SetProxySslType(string value)
		{
			ProxySslType = value;
		}
		public string GetProxySslType()
		{
			return ProxySslType;
		}
		public void SetFirewallServer(string value)
		{
			FirewallServer = value;
		}
		public string GetFirewallServer()
		{
			return FirewallServer;
		}
		public void SetFirewallPort(int value)
		{
			FirewallPort = value;
		}
		public int GetFirewallPort()
		{
			return FirewallPort;
		}
		public void SetFirewallUser(string value)
		{
			FirewallUser = value;
		}
		public string GetFirewallUser()
		{
			return FirewallUser;
		}
		public void SetFirewallPassword(string value)
		{
			FirewallPassword = value;
		}
		public string GetFirewallPassword()
		{
			return FirewallPassword;
		}
		public string GetFirewallType()
		{
			return FirewallType;
		}
		public void SetFirewallType(string value)
		{
			FirewallType = value;
		}
		public NameValueStore GetCookies()
		{
			return this.Cookies;
		}
		/// <summary>
		/// Like SetHeaders, this keeps the caller's store object itself.
		/// </summary>
		public void SetCookies(NameValueStore value)
		{
			this.Cookies = value;
		}
		public void AddCookie(string name, string value)
		{
			this.Cookies.s(name, value);
		}
		public int GetTimeout()
		{
			return this.Timeout;
		}
		public void SetTimeout(int value)
		{
			this.Timeout = value;
		}
		public string GetContentType()
		{
			return ContentType;
		}
		public void SetContentType(string value)
		{
			ContentType = value;
		}
		public string GetData()
		{
			return Data;
		}
		public void SetData(string value)
		{
			this.SetBody(value);
		}
		/// <summary>
		/// Data wins when it is non-null and non-empty, and it is also returned when FormFields.e()
		/// is not above zero. So with no data and no form fields the result can be null. Otherwise
		/// the form fields are encoded by BuildQueryString.
		/// </summary>
		public string GetBody()
		{
			string body;
			if ((Data != null && !Data.Equals("")) || !(FormFields.e() > 0))
			{
				body = Data;
			}
			else
			{
				body = BuildQueryString(FormFields);
			}
			return body;
		}
		public void SetBody(string value)
		{
			if (!StringHelper.IsNullOrEmpty(value))
			{
				if (value.StartsWith("file://"))
				{
					Data = StringHelper.s(TextHelper.Substring(value, "file://".Length));
				}
				else
				{
					Data = value;
				}
			}
		}
		public void SetIfModifiedSince(string value)
		{
			IfModifiedSince = value;
		}
		public string GetIfModifiedSince()
		{
			return IfModifiedSince;
		}
		public bool GetFollowRedirects()
		{
			return FollowRedirects;
		}
		public void SetFollowRedirects(bool value)
		{
			FollowRedirects = value;
		}
		public string GetReferer()
		{
			return Referer;
		}
		public void SetReferer(string value)
		{
			Referer = value;
		}
	}
}

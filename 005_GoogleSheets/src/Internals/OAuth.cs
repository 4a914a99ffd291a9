using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Xml;

namespace GoogleSheets {
	/// <summary>
	/// The token set of a sign-in (OAuthConnectHandler, OAuthUrlHandler, TokenRefreshHandler): ah
	/// builds it from the inputs of the request, ay holds the options that go into the
	/// authorization URL (scope and the rest), Ob sets the grant (a "refresh" uses the refresh
	/// token), ad, cc and co give the access token, the refresh token and its lifetime in seconds.
	/// </summary>
	internal class IOAuthSettings {
		private readonly ObjectMap options = new ObjectMap();
		private string grant;
		internal string ClientId, ClientSecret, RedirectUri, Code, AccessToken, RefreshToken, ProxyServer;
		internal int ProxyPort, ExpiresIn;

		public static IOAuthSettings ah(IRequestContext context) {
			IOAuthSettings tokens = new IOAuthSettings();
			tokens.ClientId = context.GetInput("OAuthClientId");
			tokens.ClientSecret = context.GetInput("OAuthClientSecret");
			tokens.RedirectUri = ErrorContext.YI(context.GetInput("redirect_uri"), ErrorContext.YI(context.GetInput("CallbackURL"), "urn:ietf:wg:oauth:2.0:oob"));
			tokens.Code = ErrorContext.YI(context.GetInput("code"), context.GetInput("Verifier"));
			tokens.RefreshToken = ErrorContext.YI(context.GetInput("refreshToken"), context.GetInput("OAuthRefreshToken"));
			tokens.ProxyServer = context.GetInput("ProxyServer");
			tokens.ProxyPort = ErrorContext.ToInt(context.GetInput("ProxyPort"), 80);
			tokens.options.p("scope", ErrorContext.YI(context.GetInput("scope"), "https://www.googleapis.com/auth/spreadsheets https://www.googleapis.com/auth/drive"));
			tokens.options.p("response_type", ErrorContext.YI(context.GetInput("response_type"), "CODE").ToLowerInvariant());
			tokens.options.p("access_type", ErrorContext.YI(context.GetInput("access_type"), "OFFLINE").ToLowerInvariant());
			tokens.options.p("approval_prompt", ErrorContext.YI(context.GetInput("approval_prompt"), "AUTO").ToLowerInvariant());
			if (!ErrorContext.fY(context.GetInput("State"))) tokens.options.p("state", context.GetInput("State"));
			return tokens;
		}

		public ObjectMap ay() { return options; }
		public void Ob(string value) { grant = value; }
		public string GetGrant() { return grant; }
		public string ad() { return AccessToken; }
		public string cc() { return RefreshToken; }
		public int co() { return ExpiresIn; }
	}

	/// <summary>
	/// Runs the sign-in of a token set at the authorization server. F with three arguments gives
	/// the URL at which the user grants access. F with a mode gets the tokens: a "refresh" grant
	/// exchanges the refresh token; otherwise a verifier code is exchanged, and in mode 1 (the
	/// desktop sign-in) without one the URL is opened in the browser and the code is awaited at
	/// the callback URL, failing with "Timeout. Please try again." when none comes.
	/// </summary>
	internal static class OAuthFlowRunner {
		internal const string AuthorizationUrl = "https://accounts.google.com/o/oauth2/auth";
		internal const string TokenUrl = "https://accounts.google.com/o/oauth2/token";
		internal static int CallbackTimeout = 120000;

		public static string F(IOAuthSettings tokens, IRequestContext context, bool throwOnError) {
			StringBuilder query = new StringBuilder();
			Add(query, "client_id", Required(tokens.ClientId, "OAuthClientId"));
			Add(query, "redirect_uri", tokens.RedirectUri);
			KeyEnumerator keys = tokens.ay().F();
			while (keys.HasMoreElements()) {
				string key = (string)keys.NextElement();
				Add(query, key, (string)tokens.ay().O(key));
			}
			return AuthorizationUrl + "?" + query;
		}

		public static void F(IOAuthSettings tokens, IRequestContext context, bool throwOnError, int mode) {
			StringBuilder form = new StringBuilder();
			if (ErrorContext.EqualsIC(tokens.GetGrant(), "refresh")) {
				Add(form, "refresh_token", Required(tokens.RefreshToken, "OAuthRefreshToken"));
				Add(form, "grant_type", "refresh_token");
			} else {
				if (ErrorContext.fY(tokens.Code) && mode == 1) tokens.Code = AwaitCode(tokens, context);
				Add(form, "code", Required(tokens.Code, "Verifier"));
				Add(form, "redirect_uri", tokens.RedirectUri);
				Add(form, "grant_type", "authorization_code");
			}
			Add(form, "client_id", Required(tokens.ClientId, "OAuthClientId"));
			Add(form, "client_secret", Required(tokens.ClientSecret, "OAuthClientSecret"));

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(TokenUrl);
			if (!ErrorContext.fY(tokens.ProxyServer)) request.Proxy = new WebProxy(tokens.ProxyServer, tokens.ProxyPort);
			request.Method = "POST";
			request.ContentType = "application/x-www-form-urlencoded";
			byte[] body = Encoding.UTF8.GetBytes(form.ToString());
			using (Stream stream = request.GetRequestStream()) stream.Write(body, 0, body.Length);
			string response;
			try {
				using (WebResponse answer = request.GetResponse())
				using (StreamReader reader = new StreamReader(answer.GetResponseStream(), Encoding.UTF8)) response = reader.ReadToEnd();
			} catch (WebException e) {
				if (e.Response == null) throw new ApiException("500", e.Message, e);
				using (StreamReader reader = new StreamReader(e.Response.GetResponseStream(), Encoding.UTF8)) response = reader.ReadToEnd();
				if (throwOnError) throw new ApiException(((int)((HttpWebResponse)e.Response).StatusCode).ToString(), Field(response, "error_description") ?? Field(response, "error") ?? e.Message);
			}
			tokens.AccessToken = Field(response, "access_token");
			tokens.RefreshToken = Field(response, "refresh_token") ?? tokens.RefreshToken;
			tokens.ExpiresIn = ErrorContext.ToInt(Field(response, "expires_in"), 0);
		}

		/// <summary>Opens the authorization URL and waits for the code at the callback URL.</summary>
		private static string AwaitCode(IOAuthSettings tokens, IRequestContext context) {
			Uri callback;
			if (!Uri.TryCreate(tokens.RedirectUri, UriKind.Absolute, out callback) || callback.Scheme != "http")
				throw new ApiException("500", "Timeout. Please try again.");
			HttpListener listener = new HttpListener();
			listener.Prefixes.Add(callback.GetLeftPart(UriPartial.Path).TrimEnd('/') + "/");
			listener.Start();
			try {
				Process.Start(F(tokens, context, true));
				IAsyncResult pending = listener.BeginGetContext(null, null);
				if (!pending.AsyncWaitHandle.WaitOne(CallbackTimeout)) throw new ApiException("500", "Timeout. Please try again.");
				HttpListenerContext answer = listener.EndGetContext(pending);
				string code = answer.Request.QueryString["code"];
				answer.Response.Close();
				if (ErrorContext.fY(code)) throw new ApiException("500", "Timeout. Please try again.");
				return code;
			} finally {
				listener.Close();
			}
		}

		private static string Required(string value, string setting) {
			if (ErrorContext.fY(value)) throw new ApiException("OAuth", "The " + setting + " must be specified.");
			return value;
		}

		private static void Add(StringBuilder form, string name, string value) {
			if (value == null) return;
			if (form.Length > 0) form.Append('&');
			form.Append(name).Append('=').Append(Uri.EscapeDataString(value));
		}

		/// <summary>A top-level field of a JSON object, as text (null when absent).</summary>
		private static string Field(string json, string name) {
			if (ErrorContext.fY(json)) return null;
			using (XmlDictionaryReader reader = JsonReaderWriterFactory.CreateJsonReader(Encoding.UTF8.GetBytes(json), XmlDictionaryReaderQuotas.Max)) {
				XmlDocument document = new XmlDocument();
				try { document.Load(reader); } catch (XmlException) { return null; }
				XmlNode node = document.DocumentElement == null ? null : document.DocumentElement.SelectSingleNode(name);
				return node == null ? null : node.InnerText;
			}
		}
	}
}

/*
 * Turns a connection's properties into request settings for an OData provider, and supplies the
 * procedures that use them. ConnectionAuthHelper.ApplyConnectionProperties copies each non-empty
 * connection property into a BuilderState under the key the requests read. It maps three special
 * authscheme values to NONE and then runs a matching login, whose session cookie or token is
 * cached back on the connection as _persist_ properties. The ShouldApply methods and
 * GetAggregationFormulas read the same connection to decide query behaviour.
 * OAuthAuthorizeProcedure and AssociationProcedure are commands that describe or build one
 * request, while EmptyProcedure does nothing.
 */
using System;
using System.IO;
using System.Linq;

using EvdeFen.Sql;

namespace ODataProvider{
	/// <summary>
	/// Command that publishes its input and output schema through BuildDescriptor and, when run,
	/// passes OAuth settings read from its arguments to OAuthFlow.BuildRequestUrl.
	/// </summary>
	internal class OAuthAuthorizeProcedure : ConnectionCommandBase {
		/// <summary>
		/// The descriptor is assembled from fragments in this order, opening with the mirorel:info
		/// element and ending with its closing tag, so new inputs or outputs belong between those
		/// two.
		/// </summary>
		public string BuildDescriptor() {
			CamlStringBuilder builder = new CamlStringBuilder();
			builder.vQ("<mirorel:info desc='Generates the user authorization URL. OAuth 2.0 will not access the network in this operation.'>");
			builder.vQ("<ns prefix=oauth name=http://www.vendor.example/ns?OauthOps/v1/>");
			builder.vQ("<input name=\'authorize_url\' required=\'true\' desc=\'The URL to allow user authorization.\'/>");
			builder.vQ("<input name=\'client_id\' required=\'true\' desc=\'The client Id.\'/>");
			builder.vQ("<input name=\'version\' values=\'1.0,2.0\' default=\'1.0\' desc=\'The OAuth version.\'/>");
			builder.vQ("<input name=\'callback_url\' desc=\'The callback URL.\' default=\'http://127.0.0.1/\' />");
			builder.vQ("<input name=\'client_secret\' desc=\'The client secret. Required for OAuth 1.0.\'/>");
			builder.vQ("<input name=\'other_options\' desc=\'Other options to control the behavior of OAuth.\'/>");
			builder.vQ("<input name=\'request_token_url\' desc=\'The request URL. Required for OAuth 1.0. OAuth 1.0 only.\'/>");
			builder.vQ("<input name='sign_method' values='HMAC-SHA1,RSA-SHA1,PLAINTEXT' default='HMAC-SHA1' desc='The signature method used to calculate the signature for OAuth 1.0.' />");
			builder.vQ("<input name='cert' desc='Path for the personal certificate PFX file. OAuth 1.0 only.' />");
			builder.vQ("<input name='cert_password' desc='Personal certificate password. OAuth 1.0 only.' />");
			builder.vQ("<input name='param:*' desc='Other parameters. OAuth 1.0 only.'/>");
			builder.vQ("<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			builder.vQ("<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />" +
				"<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />" +
				"<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />" +
				"<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />" +
				"<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />" +
				"<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' />" +
				"<input name='proxy_authtoken'   desc='The proxy authentication token.' />" +
				"<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			builder.vQ("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />" +
				"<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />" +
				"<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />" +
				"<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />" +
				"<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			builder.vQ("<input name=logfile desc='Specifies a file where the request and response XML are logged.'/>");
			builder.vQ("<input name=\'grant_type\' values='Code,Implicit' default='Code' desc=\'Authorization grant type. OAuth 2.0 only.\'/>");
			builder.vQ("<output name=\'url\' desc=\'The URL used to authorize the user.\'/>");
			builder.vQ("<output name=\'token\' desc=\'The request token. OAuth 1.0 only.\'/>");
			builder.vQ("<output name=\'token_secret\' desc=\'The request token secret. OAuth 1.0 only.\'/>");
			builder.vQ("<output name=\'param:*\' desc=\'Other parameters sent from the server. OAuth 1.0 only.\'/>");
			builder.vQ("</mirorel:info>");
			return builder.ToString();
		}

		/// <summary>
		/// The context is built by CreateFromSettings from the same arguments that are passed
		/// alongside it, so both see identical input values; the false flag is passed through
		/// unchanged.
		/// </summary>
		public void Execute(CommandArguments args) {
			OAuthFlow.BuildRequestUrl(OAuthContext.CreateFromSettings(args), args, false);
		}
	}
	/// <summary>
	/// Placeholder command: Execute has no effect and BuildDescriptor returns an empty descriptor.
	/// </summary>
	internal class EmptyProcedure : ConnectionCommandBase {
		public void Execute(CommandArguments args) {
		}
		public string BuildDescriptor() {
			string descriptor = "";
			return descriptor;
		}
	}
	/// <summary>
	/// Static helpers that translate connection properties into BuilderState values, perform the
	/// scheme-specific logins with cookie caching, and answer which query transformations apply.
	/// </summary>
	internal class ConnectionAuthHelper {
		/// <summary>
		/// Plain properties are copied first and the scheme login runs last, so the login requests
		/// that take this state already carry the copied settings; a few properties are copied only
		/// after the login.
		/// </summary>
		public static void ApplyConnectionProperties(CommandArguments args, BuilderState state, SharePointConnection2 connection) {
			ColumnProvider.c(state, connection);
			string url = "";

			// At most one of these flags is set, from the authscheme property below, and it
			// selects which login runs once the plain properties are copied.
			bool useSharePointOnline = false;
			bool useSapBusinessOne = false;
			bool useSapBiPlatform = false;
			// The connection Url is copied only when the state has no url yet, so a url already in
			// state wins. The lowercased local copy is what the SHAREPOINTONLINE login receives,
			// and it stays empty when the state already had a url.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("Url")) && StringHelper.IsNullOrEmpty(state.GetValue("url"))) {
				url = connection.GetConnectionProperty("Url");
				state.PutValue("url", url);
				state.PutValue("baseurl", url);
				url = url.ToLower();
			}

			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("Password"))) {
				state.PutValue("password", connection.GetConnectionProperty("Password"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("User"))) {
				state.PutValue("user", connection.GetConnectionProperty("User"));
			}
			// The three special schemes are handled by this class rather than by the HTTP layer,
			// so the state gets NONE and a flag records which login to run; any other value is
			// stored as given.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("authscheme"))) {
				string authScheme = connection.GetConnectionProperty("authscheme");
				if (TextHelper.EqualsIgnoreCase(authScheme, "SHAREPOINTONLINE")) {
					state.PutValue("authscheme", "NONE");
					useSharePointOnline = true;
				}
				else if (TextHelper.EqualsIgnoreCase(authScheme, "SAPBUSINESSONE")) {
					state.PutValue("authscheme", "NONE");
					useSapBusinessOne = true;
				}
				else if (TextHelper.EqualsIgnoreCase(authScheme, "SAPBIPLATFORM")) {
					state.PutValue("authscheme", "NONE");
					useSapBiPlatform = true;
				}
				else {
					state.PutValue("authscheme", authScheme);
				}
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("UseIdUrl"))) {
				// useprimarykeys holds the inverse of UseIdUrl in .NET boolean spelling:
				// UseIdUrl=true stores False and UseIdUrl=false stores True.
				state.PutValue("useprimarykeys", "" + !StringHelper.ToBool(connection.GetConnectionProperty("UseIdUrl"), false));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("KerbosSPN"))) {
				state.PutValue("kerberosspn", connection.GetConnectionProperty("KerbosSPN"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("Charset"))) {
				state.PutValue("charset", connection.GetConnectionProperty("Charset"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("DataFormat"))) {
				state.PutValue("format", connection.GetConnectionProperty("DataFormat"));
			}
			// An explicit ODataVersion other than AUTO (compared after ToUpper, so auto also
			// counts) is used and also written to state as the detected version. Otherwise a
			// detected version persisted on the connection is reused, and only when neither exists
			// is the state told to auto-detect.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("ODataVersion")) && !connection.GetConnectionProperty("ODataVersion").ToUpper().Equals("AUTO")) {
				state.PutValue("odataversion", connection.GetConnectionProperty("ODataVersion"));
				state.PutValue("_persist_detectedodataversion", connection.GetConnectionProperty("ODataVersion"));
			}
			else if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_detectedodataversion"))) {
				state.PutValue("odataversion", connection.GetConnectionProperty("_persist_detectedodataversion"));
			}
			else {
				state.PutValue("odataversion", "auto");
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAccessToken"))) {
				state.PutValue("OAuthAccessToken", connection.GetConnectionProperty("OAuthAccessToken"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAccessTokenSecret"))) {
				state.PutValue("OAuthAccessTokenSecret", connection.GetConnectionProperty("OAuthAccessTokenSecret"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthClientId"))) {
				// The state key is spelled OAuthClientID with a capital D, while the connection
				// property is OAuthClientId.
				state.PutValue("OAuthClientID", connection.GetConnectionProperty("OAuthClientId"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthClientSecret"))) {
				state.PutValue("OAuthClientSecret", connection.GetConnectionProperty("OAuthClientSecret"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthVersion"))) {
				// OAuthVersion is stored under the plain key version, the same name the OAuth
				// procedure's descriptor uses for its input.
				state.PutValue("version", connection.GetConnectionProperty("OAuthVersion"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAuthorizationUrl"))) {
				state.PutValue("OAuthAuthorizationUrl", connection.GetConnectionProperty("OAuthAuthorizationUrl"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthAccessTokenUrl"))) {
				state.PutValue("OAuthAccessTokenUrl", connection.GetConnectionProperty("OAuthAccessTokenUrl"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthRequestTokenUrl"))) {
				state.PutValue("OAuthRequestTokenUrl", connection.GetConnectionProperty("OAuthRequestTokenUrl"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthParams"))) {
				// Each item must hold name=value and becomes the state entry OAuthParam:name,
				// split at its first '=', so b=x=y gives OAuthParam:b with value x=y. An item with
				// no '=' or ending in '=' throws, but items before it are already stored.
				string[] oauthParams = StringHelper.sZ(connection.GetConnectionProperty("OAuthParams"), ",");
				for (int i = 0; i < oauthParams.Length; i++) {
					if (oauthParams[i].IndexOf("=") == -1 || oauthParams[i].IndexOf("=") == oauthParams[i].Length - 1) {
						throw LocalizedMessages.CreateError("Connection", "Invalid parameter. Use the syntax paramname=value.");
					}
					string param = oauthParams[i];
					string pname = TextHelper.Substring(param, 0, oauthParams[i].IndexOf("="));
					string pvalue = TextHelper.Substring(param, oauthParams[i].IndexOf("=") + 1, oauthParams[i].Length);
					state.PutValue("OAuthParam:" + pname, pvalue);
				}
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthLaunchBrowserCmd"))) {
				state.PutValue("launch_browser_cmd", connection.GetConnectionProperty("OAuthLaunchBrowserCmd"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("OAuthGrantType"))) {
				// The grant type is uppercased, so Code is stored as CODE.
				state.PutValue("GrantType", connection.GetConnectionProperty("OAuthGrantType").ToUpper());
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("CallbackUrl"))) {
				state.PutValue("CallbackUrl", connection.GetConnectionProperty("CallbackUrl"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SortColumns"))) {
				state.PutValue("sortcolumns", connection.GetConnectionProperty("SortColumns"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("UseEtags"))) {
				state.PutValue("useetags", connection.GetConnectionProperty("UseEtags"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_sapcookie"))) {
				ColumnProvider.m(connection.GetConnectionProperty("_sapcookie"), state);
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("CollectionFormat"))) {
				state.PutValue("collectionformat", connection.GetConnectionProperty("CollectionFormat"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_odataserviceurl"))) {
				state.PutValue("_odataserviceurl", connection.GetConnectionProperty("_odataserviceurl"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_odatatablefeeddata"))) {
				state.PutValue("_odatatablefeeddata", connection.GetConnectionProperty("_odatatablefeeddata"));
			}
			// For SHAREPOINTONLINE a missing User or Password is passed as empty so the cookie
			// helper raises its own error. The returned cookie is split at its first '=' (n=a=b
			// gives name n, value a=b), and usesponlineauth is set only when a cookie containing
			// '=' came back.
			if (useSharePointOnline) {
				string cookie = GetSharePointOnlineCookie(connection.GetConnectionProperty("User") == null ? "" : connection.GetConnectionProperty("User"), connection.GetConnectionProperty("Password") == null ? "" : connection.GetConnectionProperty("Password"), url, connection, state);
				if (!StringHelper.IsNullOrEmpty(cookie) && cookie.IndexOf('=') > -1) {
					ColumnProvider.m(state, TextHelper.Substring(cookie, 0, cookie.IndexOf('=')), TextHelper.Substring(cookie, cookie.IndexOf('=') + 1));
					state.PutValue("usesponlineauth", "true");
				}
			}
			else if (useSapBusinessOne) {
				ApplySapBusinessOneSettings(args, connection, state);
			}
			else if (useSapBiPlatform) {
				ApplySapBiPlatformAuth(args, connection, state);
			}
			// These three settings are copied after the scheme logins, so they are not yet in
			// state while those logins run.
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SupportsExpand"))) {
				state.PutValue("supportsexpand", connection.GetConnectionProperty("SupportsExpand"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("UseLowercaseForBearerToken"))) {
				state.PutValue("UseLowerCaseForBearerToken", connection.GetConnectionProperty("UseLowercaseForBearerToken"));
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("UseDotNETSpaceEscape"))) {
				state.PutValue("UseDotNETSpaceEscape", connection.GetConnectionProperty("UseDotNETSpaceEscape"));
			}
		}

		/// <summary>
		/// An explicit authcookie property always wins, then a cached _persist_cookie while
		/// GetCookieState reports new, and only otherwise a fresh request through
		/// HttpRequestHelper.SendRequest. A fresh non-empty cookie is cached with its expiry; an
		/// empty one is returned without caching, so the next call requests again.
		/// </summary>
		public static string GetSharePointOnlineCookie(string user, string password, string url, SharePointConnection2 connection, BuilderState state) {
			if (StringHelper.IsNullOrEmpty(user) || StringHelper.IsNullOrEmpty(password)) {
				throw LocalizedMessages.CreateError("Connection", "A user and password must be specified to use SharePoint Online Authentication.");
			}

			string cookie = "";
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("authcookie"))) {
				cookie = connection.GetConnectionProperty("authcookie");
			}
			else {
				string cookieState = GetCookieState(connection);
				if (cookieState.Equals("old")) {
					cookie = HttpRequestHelper.SendRequest(user, password, url, state);
					if (!StringHelper.IsNullOrEmpty(cookie)) {
						connection.SetConnectionProperty("_persist_expires", "" + GetCookieExpiryMinutes(connection));
						connection.SetConnectionProperty("_persist_cookie", cookie);
					}
				}
				else {
					cookie = connection.GetConnectionProperty("_persist_cookie");
				}
			}
			return cookie;
		}


		/// <summary>
		/// Obtains a logon token for the SAPBIPLATFORM scheme and attaches it to the state as a
		/// header pair. A login happens only when no token is cached and both User and Password are
		/// set; a cached _persist_sapbotoken is reused on every later call, with no expiry check.
		/// </summary>
		public static void ApplySapBiPlatformAuth(CommandArguments args, SharePointConnection2 connection, BuilderState state) {
			if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_sapbotoken")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("User")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("Password"))) {
				String logonUrl = null;
				try {
					// The logon address keeps only the scheme, host and port of Url. Uri.Port
					// supplies the scheme's default port when Url has none, so a port is always
					// written. A Url that Uri cannot parse becomes a CompileException with code
					// 500.
					Uri uri = new Uri(connection.GetConnectionProperty("Url"));
					logonUrl = uri.Scheme + "://" + uri.Host + ":" + uri.Port + "/biprws/logon/long";
				}
				catch (Exception ex) {
					throw new CompileException("500", StringHelper.GetMessage(ex));
				}

				state.PutValue("url", logonUrl);
				// The GET response names the authentication type: the text of the first auth attr
				// element, taken between its '>' and the next '</'. Without it no credentials are
				// posted and no token is stored.
				BuilderState[] results = args.CallForItems(new HttpGetCommand(), state);
				String authType = null;
				String content = null;
				if (results != null && results.Length > 0) {
					content = results[0].GetValue("content");
					if (!StringHelper.IsNullOrEmpty(content) && content.IndexOf("<attr name=\"auth\"") > -1) {
						authType = TextHelper.Substring(content, content.IndexOf("<attr name=\"auth\""));
						authType = TextHelper.Substring(authType, authType.IndexOf('>') + 1, authType.IndexOf("</"));
					}
				}

				if (authType != null) {
					// StringHelper.Format fills the three placeholders in the order user,
					// password, authentication type, matching the values array below.
					String template = "<attrs xmlns=\"http://www.sap.com/rws/bip\">  <attr name=\"userName\" type=\"string\">{0}</attr>  <attr name=\"password\" type=\"string\">{1}</attr>  <attr name=\"auth\" type=\"string\">{2}</attr></attrs>";
					String[] values = { connection.GetConnectionProperty("User"), connection.GetConnectionProperty("Password"), authType};

					String postData = StringHelper.Format(template, values);

					state.PutValue("postdata", postData);
					results = args.CallForItems(new HttpPostCommand(), state);
					if (results != null && results.Length > 0) {
						content = results[0].GetValue("content");
						// The LogonToken text is cut the same way as the authentication type and
						// cached on the connection, so later calls skip both requests.
						if (!StringHelper.IsNullOrEmpty(content) && content.IndexOf("<attr name=\"LogonToken\"") > -1) {
							string token = TextHelper.Substring(content, content.IndexOf("<attr name=\"LogonToken\""));
							token = TextHelper.Substring(token, token.IndexOf(">") + 1, token.IndexOf("</"));
							connection.SetConnectionProperty("_persist_sapbotoken", token);
						}
					}
				}
				// Both keys are removed whether or not a token was obtained. The url entry was
				// overwritten with the logon address above, so after this the state holds no url
				// entry at all.
				state.Remove("postdata");
				state.Remove("url");
			}
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_sapbotoken"))) {
				state.AddValue("header:name", "X-SAP-LogonToken");
				state.AddValue("header:value", connection.GetConnectionProperty("_persist_sapbotoken"));
			}
		}

		/// <summary>
		/// For SAPBUSINESSONE the company comes from SAPCompanyDB, falling back to CompanyDB, and
		/// each line of the returned cookie text is split at its first '=' into a cookie name and
		/// value. A line without '=' makes String.Substring throw ArgumentOutOfRangeException.
		/// </summary>
		public static void ApplySapBusinessOneSettings(CommandArguments args, SharePointConnection2 connection, BuilderState state) {
			string companyDb = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SAPCompanyDB")) ? connection.GetConnectionProperty("SAPCompanyDB") : connection.GetConnectionProperty("CompanyDB");
			String cookies = GetSapBusinessOneCookie(connection.GetConnectionProperty("User") == null ? "" : connection.GetConnectionProperty("User"), connection.GetConnectionProperty("Password") == null ? "" : connection.GetConnectionProperty("Password"), companyDb, connection, state, args);
			String[] lines = StringHelper.je(cookies, true, "\r\n");
			for (int i = 0; i < lines.Length; i++) {
				ColumnProvider.m(state, lines[i].Substring(0, lines[i].IndexOf('=')), lines[i].Substring(lines[i].IndexOf('=') + 1));
			}
		}

		/// <summary>
		/// Uses the same precedence as the SHAREPOINTONLINE helper: authcookie first, then a cached
		/// cookie while it is new, then a fresh login. Before a fresh login any cached cookie
		/// triggers a LogoutOperation call, and companydb is put in state for SessionLoginHandler,
		/// whose first result supplies the cookies value.
		/// </summary>
		public static string GetSapBusinessOneCookie(string user, string password, string companyDb, SharePointConnection2 connection, BuilderState state, CommandArguments args) {
			if (StringHelper.IsNullOrEmpty(user) || StringHelper.IsNullOrEmpty(password) || StringHelper.IsNullOrEmpty(companyDb)) {
				throw ValueResolver.CreateException("Connection", "A user, password, and SAP company must be spedified to connect to SAP Business One.");
			}

			String cookie = null;
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("authcookie"))) {
				cookie = connection.GetConnectionProperty("authcookie");
			}
			else {
				string cookieState = GetCookieState(connection);
				if (cookieState.Equals("old")) {
					if (connection.GetConnectionProperty("_persist_cookie") != null) {
						args.CallForItems(new LogoutOperation(), state);
					}
					state.PutValue("companydb", companyDb);
					BuilderState[] results = args.CallForItems(new SessionLoginHandler(), state);
					if (results.Length > 0 && results[0].GetValue("cookies") != null)
						cookie = results[0].GetValue("cookies");

					if (!StringHelper.IsNullOrEmpty(cookie)) {
						connection.SetConnectionProperty("_persist_expires", "" + GetCookieExpiryMinutes(connection));
						connection.SetConnectionProperty("_persist_cookie", cookie);
					}
				}
				else {
					cookie = connection.GetConnectionProperty("_persist_cookie");
				}
			}
			return cookie;
		}

		public static bool IsTransformEnabled = true;
		public static bool DefaultFlag = true;
		/// <summary>
		/// Default list returned by GetAggregationFormulas when the AggregationFormulas property is
		/// empty.
		/// </summary>
		public static String[] DefaultAggregationFormulas = new String[] { "countdistinct", "average", "sum", "min", "max", "$count" };
		/// <summary>
		/// Session length used for cookie caching: 1440 minutes (one day) by default, and 30 when
		/// the raw authscheme property equals SAPBUSINESSONE in any case.
		/// </summary>
		public static int GetSessionTimeoutMinutes(SharePointConnection2 connection) {
			int minutes = 24 * 60;

			if (StringHelper.EqualsIgnoreCase("SAPBUSINESSONE", connection.GetConnectionProperty("authscheme"))) {
				minutes = 30;
			}
			return minutes;
		}

		/// <summary>
		/// Returns the cache expiry in whole minutes since the Unix epoch, computed as the current
		/// UTC time plus one day and floored. GetCookieState compares this value with the current
		/// minute count.
		/// </summary>
		public static long GetCookieExpiryMinutes(SharePointConnection2 connection) {
			int minutes = GetSessionTimeoutMinutes(connection);
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SPCookie"))) {
				minutes = connection.GetIntProperty("SPCookie", minutes);
			}

			long expires = (long)Math.Floor(TimeSpan.FromTicks(DateTime.UtcNow.AddDays(1).Ticks - new DateTime(1970, 01, 01).Ticks).TotalMinutes);
			return expires;
		}

		/// <summary>
		/// Reports new only when both _persist_expires and _persist_cookie are set and more than 30
		/// minutes remain; otherwise it reports old. With expires 1000 and now 969 the gap is 31,
		/// giving new, while at now 970 the gap is 30, giving old. A non-numeric _persist_expires
		/// makes Int64.Parse throw FormatException.
		/// </summary>
		public static string GetCookieState(SharePointConnection2 connection) {
			string result = "old";
			if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_expires")) && !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_persist_cookie"))) {
				long expires = Int64.Parse(connection.GetConnectionProperty("_persist_expires"));

				long now = (long)Math.Floor(TimeSpan.FromTicks(DateTime.UtcNow.Ticks - new DateTime(1970, 01, 01).Ticks).TotalMinutes);
				if ((expires - now) > 30)
					result = "new";
				else
					result = "old";
			}
			return result;
		}

		/// <summary>
		/// All gives true and Off gives false, both compared case-insensitively. Any other value is
		/// true only if it contains aggregate in any case, so Aggregate,Sort gives true and Sort
		/// gives false. Callers pass only non-empty values.
		/// </summary>
		static bool ParseApplyTransformations(String value) {
			if (StringHelper.EqualsIgnoreCase(value, "All"))
				return true;
			else if (StringHelper.EqualsIgnoreCase(value, "Off"))
				return false;
			else if (value.ToLower().Contains("aggregate"))
				return true;
			else
				return false;
		}

		/// <summary>
		/// An ApplyTransformations setting decides alone. Without it, the answer comes from a
		/// cached capability check on HTTPTestFile when that is set, or else on url.
		/// ShouldApplyDefaults and ShouldApplySorts follow the same order with a different
		/// capability check.
		/// </summary>
		public static bool ShouldApplyFilters(EvdeFen.Sql.IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			if (!StringHelper.IsNullOrEmpty(setting)) {
				return ParseApplyTransformations(setting);
			}
			else if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("HTTPTestFile"))) {
				return ODataMetadataParser.CachedSupportsAggregate(connection.GetConnectionProperty("HTTPTestFile"));
			}
			else {
				return ODataMetadataParser.CachedSupportsAggregate(url);
			}
		}

		/// <summary>
		/// Same precedence as ShouldApplyFilters, falling back to the cached group-by check.
		/// </summary>
		public static bool ShouldApplyDefaults(EvdeFen.Sql.IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			if (!StringHelper.IsNullOrEmpty(setting)) {
				return ParseApplyTransformations(setting);
			}
			else if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("HTTPTestFile"))) {
				return ODataMetadataParser.CachedSupportsGroupBy(connection.GetConnectionProperty("HTTPTestFile"));
			}
			else {
				return ODataMetadataParser.CachedSupportsGroupBy(url);
			}
		}

		/// <summary>
		/// Same precedence as ShouldApplyFilters, falling back to the cached search check.
		/// </summary>
		public static bool ShouldApplySorts(EvdeFen.Sql.IDataConnection connection, string url) {
			string setting = connection.GetConnectionProperty("ApplyTransformations");
			if (!StringHelper.IsNullOrEmpty(setting)) {
				return ParseApplyTransformations(setting);
			}
			else if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("HTTPTestFile"))) {
				return ODataMetadataParser.CachedSupportsSearch(connection.GetConnectionProperty("HTTPTestFile"));
			}
			else {
				return ODataMetadataParser.CachedSupportsSearch(url);
			}
		}

		/// <summary>
		/// AggregationFormulas overrides the defaults when set. Otherwise the shared
		/// DefaultAggregationFormulas array itself is returned, so a caller that changes the result
		/// changes the default for every later call.
		/// </summary>
		public static string[] GetAggregationFormulas(EvdeFen.Sql.IDataConnection connection) {
			var formulas = !StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("AggregationFormulas")) ? StringHelper.Us(connection.GetConnectionProperty("AggregationFormulas"), true) : DefaultAggregationFormulas;
			return formulas;
		}
	}

	/// <summary>
	/// Command that links an entity of fromtable to an entity of the table behind a navigation
	/// property. It sends the source and destination entity URLs through CopyEntityOperation, with
	/// this instance as the callback object.
	/// </summary>
	internal class AssociationProcedure : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
		/// <summary>
		/// When UseResolver is true, both table URLs come from BuildTableUrl with ResolveSegments
		/// passed along; when it is false, the table name is simply appended to ServiceUrl.
		/// </summary>
		protected internal bool ResolveSegments = false;
		protected internal bool UseResolver = true;
		public void Execute(CommandArguments args) {
			Initialize(args);
			BuildAssociationRequest(args);
		}

		public void BuildAssociationRequest(CommandArguments args) {
			string fromTable = Context.GetVariable("fromtable");
			EvdeFen.Sql.ColumnInfo[] columns = ColumnProvider.O(Connection, fromTable);


			string fromKeyType = "";
			string toKeyType = "";

			string refTable = "";
			string navProperty = args.GetVariable("tonavigationproperty");
			bool isCollection = false;
			// Single pass over fromtable's columns. The last key column seen sets fromKeyType, so
			// with a composite key only that column's type is used. The navigation column whose
			// internal name matches tonavigationproperty case-insensitively supplies the
			// referenced table and its collection flag; key columns are never tested as navigation
			// columns.
			for (int i = 0; i < columns.Length; i++) {
				if (columns[i].GetIsKey()) {
					fromKeyType = columns[i].GetExtraInfo("other:internaldatatype");
				}
				else if (StringHelper.ToBool(columns[i].GetExtraInfo("other:isnavigation"), false) && StringHelper.EqualsIgnoreCase(columns[i].GetExtraInfo("other:internalcolumnname"), navProperty)) {
					refTable = columns[i].GetExtraInfo("other:navgationreftable");
					isCollection = StringHelper.ToBool(columns[i].GetExtraInfo("other:naviscollection"), false);
				}
			}

			// An empty ServiceUrl falls back to the url in RequestData. A missing navigation match
			// then fails with code 500 before any URL is built.
			if (StringHelper.IsNullOrEmpty(ServiceUrl)) {
				ServiceUrl = RequestData.GetValue("url");
			}
			if (StringHelper.IsNullOrEmpty(refTable)) {
				throw new CompileException("500", "Unable to perform an association on [" + navProperty + "]. Could not identify a matching EntitySet to reference the existing entity from.");
			}
			string destinationUrl = UseResolver ? BuildTableUrl(ServiceUrl, refTable, args, ResolveSegments) : ServiceUrl + refTable;
			string sourceUrl = UseResolver ? BuildTableUrl(ServiceUrl, fromTable, args, ResolveSegments) : ServiceUrl + fromTable;

			// The target key type is taken from the first key column of refTable. If its columns
			// cannot be retrieved, as shown by that message text in the CompileException, the key
			// is treated as Edm.String; any other CompileException is rethrown.
			try {
				columns = ColumnProvider.O(Connection, refTable);
				for (int i = 0; i < columns.Length; i++) {
					if (columns[i].GetIsKey()) {
						toKeyType = columns[i].GetExtraInfo("other:internaldatatype");
						break;
					}
				}
			}
			catch (CompileException e) {
				if (e.G().Contains("Unable to retrieve columns for table")) {
					toKeyType = "Edm.String";
				}
				else {
					throw e;
				}
			}

			// convertToGmt is true when convertdatetimetogmt is true and otherwise takes
			// ConvertToGMT, so either property can turn it on.
			bool convertToGmt =
			Connection.GetBoolProperty("convertdatetimetogmt", false) ? Connection.GetBoolProperty("convertdatetimetogmt", false) : Connection.GetBoolProperty("ConvertToGMT", false);

			double version = GetODataVersionNumber();
			// Any comma in the version text becomes a dot, so under a culture that writes 4.01 as
			// 4,01 the state still gets 4.01.
			RequestData.PutValue("odataversion", ("" + GetODataVersionNumber()).Replace(',', '.'));


			AddFormatHeader(RequestData, ColumnProvider.Y(args, fromTable, ResolveSegments));
			// Both ids take the form entity-set URL, the key literal in parentheses, then '/'.
			// Each literal is formatted for its own key type with the same version and date
			// settings.
			RequestData.PutValue("sourceid", sourceUrl + "(" + ODataFormatter.FormatLiteralOptions(fromKeyType, args.GetVariable("fromid"), version, "", convertToGmt, GetDateFormat(), GetDateTimeFormat(), GetDateTimeOffsetFormat(), "", true) + ")/");
			RequestData.PutValue("destinationentityset", navProperty);
			RequestData.PutValue("destinationid", destinationUrl + "(" + ODataFormatter.FormatLiteralOptions(toKeyType, args.GetVariable("toid"), version, "", convertToGmt, GetDateFormat(), GetDateTimeFormat(), GetDateTimeOffsetFormat(), "", true) + ")/");
			// A method variable given by the caller wins and is uppercased. Otherwise a
			// single-valued navigation uses PUT, and a collection leaves method unset.
			if (!StringHelper.IsNullOrEmpty(args.GetVariable(""))) {
				RequestData.PutValue("method", args.GetVariable("").ToUpper());
			}
			else if (!isCollection) {
				RequestData.PutValue("method", "PUT");
			}
			args.CallWithCallback(new CopyEntityOperation(), RequestData, this);
		}

		public string BuildDescriptor() {
			string descriptor = "";
			return descriptor;
		}
		/// <summary>
		/// Each call pushes a result onto Context; the state argument is not read.
		/// </summary>
		public void ResetState(BuilderState state) {
			Context.PushResult();
		}
	}
}

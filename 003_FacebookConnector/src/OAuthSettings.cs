/*
 * Holds the OAuth, JWT, logging, firewall and proxy settings for one operation. FromContext is the
 * usual way to build one: it reads each input by key from an ActionContext, runs it through the
 * matching setter and stores the context last. Most string setters turn null into an empty string,
 * so their getters return "" rather than null. The message, option, refresh-token, logging, SSL,
 * firewall, proxy and record setters store their input as given. SignMethod and
 * JwtSignatureAlgorithm turn their input into a code or an algorithm name, and JwtAssertionBuilder
 * reads the JWT members.
 */
using System;

namespace FacebookConnector {

    internal class OAuthSettings {
        private ActionContext context;
        public string Realm() { string value = realm; return value; }
        public string AccessTokenUrl() { string value = accessTokenUrl; return value; }
        /// <summary>
        /// This setter, and the others below with the same shape, replace null with an empty
        /// string, so the field keeps a non-null value when it is handed null.
        /// </summary>
        public void AccessTokenUrl(string value) { 
            if (value == null) {
				value = "";
			}
            accessTokenUrl = value; 
        }
        /// <summary>
        /// A lower-case getter and setter pair backed by requestTokenUrlValue; FromContext fills it
        /// from request_token_url, and authorizeUrl2 does the same for authorize_url.
        /// </summary>
        public string requestTokenUrl() { string value = requestTokenUrlValue; return value; }
        public void requestTokenUrl(string value) { 
            if (value == null) {
				value = "";
			}
            requestTokenUrlValue = value; 
        }
        public string authorizeUrl2() { string value = authorizeUrl; return value; }
        public void authorizeUrl2(string value) { 
            if (value == null) {
				value = "";
			}
            authorizeUrl = value; 
        }
        public string Verifier() { string value = verifier; return value; }
        public void Verifier(string value) { 
            if (value == null) {
				value = "";
			}
            verifier = value; 
        }
        public string Version() { string value = version; return value; }
        /// <summary>
        /// Null falls back to "1.0", the field's own default, rather than to an empty string.
        /// </summary>
        public void Version(string value) {
            if (value == null) {
				value = "1.0";
			}
            version = value; 
        } 
        public void User(string value) { 
            if (value == null) {
				value = "";
			}
            user = value;
        }
        public string User() { string value = user; return value; }
        public void Password(string value) { 
            if (value == null) {
				value = "";
			}
            password = value; 
        }
        public string Password() { string value = password; return value; }
        public void Scope(string value) { 
            if (value == null) {
				value = "";
			}
            scope = value; 
        }
        public string Scope() { string value = scope; return value; }
        public string ClientId() { string value = clientId; return value; }
        public void ClientId(string value) { 
            if (value == null) {
				value = "";
			}
            clientId = value; 
        }
        public string ClientSecret() { string value = clientSecret; return value; }
        public void ClientSecret(string value) { 
            if (value == null) {
				value = "";
			}
            clientSecret = value; 
        }
        public string LaunchBrowserCmd() { string value = launchBrowserCmd; return value; }
        public void LaunchBrowserCmd(string value) { 
            if (value == null) {
				value = "";
			}
            launchBrowserCmd = value; 
        }
        public string CallbackUrl() { string value = callbackUrl; return value; }
        public void CallbackUrl(string value) { 
            if (value == null) {
				value = "";
			}
            callbackUrl = value; 
        }
        public string Token() { string value = token; return value; }
        public void Token(string value) { 
            if (value == null) {
				value = "";
			}
            token = value; 
        }
        public string TokenSecret() { string value = tokenSecret; return value; }
        public void TokenSecret(string value) { 
            if (value == null) {
				value = "";
			}
            tokenSecret = value; 
        }
        /// <summary>
        /// The getter name differs from the setter: SignMethod takes a method name, and
        /// SignMethodCode returns the stored number.
        /// </summary>
        public int SignMethodCode() { int value = signMethod; return value; }
        /// <summary>
        /// The input is uppercased first, so "hmac-sha1" selects 0. Any other text, null included,
        /// leaves the previous code in place, so a fresh instance given an unrecognized name keeps
        /// HMAC-SHA1.
        /// </summary>
        public void SignMethod(string value) {
            if (value == null) {
				value = "";
			}

			if(!StringHelper.Df(value)) {
				value = value.ToUpper();
				if(value.Equals("HMAC-SHA1")) {
					signMethod = 0;
				} else if(value.Equals("RSA-SHA1")) {
					signMethod = 1;
				} else if(value.Equals("PLAINTEXT")) {
					signMethod = 2;
				}
			}
        }
        public string GrantType() { string value = grantType; return value; }
        public void GrantType(string value) { 
            if (value == null) {
				value = "";
			}
            grantType = value; 
        }
        public string PostData() { string value = postData; return value; }
        public void PostData(string value) { 
            if (value == null) {
				value = "";
			}
            postData = value; 
        }
        public string ExtraValue() { string value = extraValue; return value; }
        public void ExtraValue(string value) { 
            if (value == null) {
				value = "";
			}
            extraValue = value; 
        }
        /// <summary>
        /// The setter replaces a null map with a new empty one, so Params never returns null.
        /// </summary>
        public CaseInsensitiveMap Params() { CaseInsensitiveMap value = parameters; return value; }
        public void Params(CaseInsensitiveMap value) { 
            if (value == null) {
				value = new CaseInsensitiveMap();
			}
            parameters = value; 
        }
        /// <summary>
        /// There is no setter, so this returns the map created with the instance every time.
        /// </summary>
        public CaseInsensitiveMap ExtraParams() { CaseInsensitiveMap value = extraParams; return value; }
        public bool UseJwt() { bool value = useJwt; return value; }
        public void UseJwt(bool value) { 
            useJwt = value; 
        }
        public string JwtIssuer() { string value = jwtIssuer; return value; }
        public void JwtIssuer(string value) { 
            if (value == null) {
				value = "";
			}
            jwtIssuer = value; 
        }
        public string JwtSubject() { string value = jwtSubject; return value; }
        public void JwtSubject(string value) { 
            if (value == null) {
				value = "";
			}
            jwtSubject = value; 
        }
        public string JwtAudience() { string value = jwtAudience; return value; }
        public void JwtAudience(string value) { 
            if (value == null) {
				value = "";
			}
            jwtAudience = value; 
        }
        public string JwtScope() { string value = jwtScope; return value; }
        public void JwtScope(string value) { 
            if (value == null) {
				value = "";
			}
            jwtScope = value; 
        }
        public string JwtSignatureAlgorithm() { string value = jwtSignatureAlgorithm; return value; }
        /// <summary>
        /// The input is uppercased, and "RSA-SHA256" becomes "RS256"; every other value is kept in
        /// upper case, so "rs256" also ends up as "RS256". JwtAssertionBuilder accepts only
        /// "RS256", so any other name fails when the assertion is built, not here.
        /// </summary>
        public void JwtSignatureAlgorithm(string value) { 
            if (value == null) {
				value = "";
			}
            value = value.ToUpper();
            if(value.Equals("RSA-SHA256")) {
                jwtSignatureAlgorithm = "RS256";
            } else {
                jwtSignatureAlgorithm = value; 
            }
        }
        /// <summary>
        /// Seconds added to the issue time to give the expiry claim. FromContext passes 3600 as the
        /// second argument to StringHelper.i, the same as the field's initial value.
        /// </summary>
        public int JwtValidityTime() { int value = jwtValidityTime; return value; }
        public void JwtValidityTime(int value) { 
            jwtValidityTime = value; 
        }
        public string JwtCertStore() { string value = jwtCertStore; return value; }
        public void JwtCertStore(string value) { 
            if (value == null) {
				value = "";
			}
            jwtCertStore = value; 
        }
        public int JwtCertStoreType() { int value = jwtCertStoreType; return value; }
        /// <summary>
        /// JwtAssertionBuilder rejects a store type of zero or below, so the initial 0 must be
        /// replaced before a JWT can be built.
        /// </summary>
        public void JwtCertStoreType(int value) { 
            jwtCertStoreType = value; 
        }
        /// <summary>
        /// A null value leaves the stored type unchanged. Otherwise the number from StringHelper.sT
        /// is stored, and a result of -1 raises an OAuthContextException that quotes the rejected
        /// text.
        /// </summary>
        public void JwtCertStoreType(string value) {
            int storeType = StringHelper.sT(value);
            if (value == null) {
                return;
            }
            if (storeType == -1) {
                throw OAuthMessages.CreateException("OAuthContextException", "The OAuthJWTCertType value '" + value + "' is invalid.");
            }
            this.JwtCertStoreType(storeType);
        }
        public string JwtCertStorePassword() { string value = jwtCertStorePassword; return value; }
        public void JwtCertStorePassword(string value) { 
            if (value == null) {
				value = "";
			}
            jwtCertStorePassword = value; 
        }
        public string JwtCertSubject() { string value = jwtCertSubject; return value; }
        public void JwtCertSubject(string value) { 
            if (value == null) {
				value = "";
			}
            jwtCertSubject = value; 
        }
        /// <summary>
        /// SuccessMessage, FailureMessage and the setters below store their input as given, null
        /// included, without the empty-string substitution used above.
        /// </summary>
        public string SuccessMessage() { string value = successMessage; return value; }
        public void SuccessMessage(string value) { 
            successMessage = value; 
        }
        public string FailureMessage() { string value = failureMessage; return value; }
        public void FailureMessage(string value) { 
            failureMessage = value; 
        }
        public string OtherOptions() { string value = otherOptions; return value; }
        public void OtherOptions(string value) { 
            otherOptions = value; 
        }
        public string RefreshToken() { string value = refreshToken; return value; }
        public void RefreshToken(string value) { 
            refreshToken = value; 
        }
        public void MaxRetries(int value) { 
            maxRetries = value; 
        }
        public string LogFile() { string value = logFile; return value; }
        public void LogFile(string value) { 
            logFile = value; 
        }
        public string Verbosity() { string value = verbosity; return value; }
        public void Verbosity(string value) { 
            verbosity = value; 
        }
        public bool HideRequestFromLog() { bool value = hideRequestFromLog; return value; }  
        public void HideRequestFromLog(bool value) { 
            hideRequestFromLog = value; 
        }
        public string SslCert() { string value = sslCert; return value; }
        public void SslCert(string value) { 
            sslCert = value; 
        }
        public string FirewallServer() { string value = firewallServer; return value; }
        public void FirewallServer(string value) { 
            firewallServer = value; 
        }
        public string FirewallType() { string value = firewallType; return value; }
        public void FirewallType(string value) { 
            firewallType = value; 
        }
        public string FirewallUser() { string value = firewallUser; return value; }
        public void FirewallUser(string value) { 
            firewallUser = value; 
        }
        public string FirewallPassword() { string value = firewallPassword; return value; }
        public void FirewallPassword(string value) { 
            firewallPassword = value; 
        }
        public string FirewallPort() { string value = firewallPort; return value; }
        public void FirewallPort(string value) { 
            firewallPort = value; 
        }
        public string ProxyAuto() { string value = proxyAuto; return value; }
        public void ProxyAuto(string value) { 
            proxyAuto = value; 
        }
        public string ProxyHeader() { string value = proxyHeader; return value; }
        public void ProxyHeader(string value) { 
            proxyHeader = value; 
        }
        public string ProxySslType() { string value = proxySslType; return value; }
        public void ProxySslType(string value) { 
            proxySslType = value; 
        }
        public string ProxyServer() { string value = proxyServer; return value; }
        public void ProxyServer(string value) { 
            proxyServer = value; 
        }
        public string ProxyUser() { string value = proxyUser; return value; }
        public void ProxyUser(string value) { 
            proxyUser = value; 
        }
        public string ProxyPassword() { string value = proxyPassword; return value; }
        public void ProxyPassword(string value) { 
            proxyPassword = value; 
        }
        public string ProxyPort() { string value = proxyPort; return value; }
        public void ProxyPort(string value) { 
            proxyPort = value; 
        }
        public string RecordToFile() { string value = recordToFile; return value; }
        public void RecordToFile(string value) { 
            recordToFile = value; 
        }
        /// <summary>
        /// Builds settings from an operation context by key. Every value goes through a setter, so
        /// each setter's null handling and normalization apply. The boolean inputs go through
        /// StringHelper.Dh with false as the second argument, and the generic parameters come from
        /// StringHelper.Tj over context.FH() with the "param:*" pattern.
        /// </summary>
        public static OAuthSettings FromContext(ActionContext context) {
            OAuthSettings settings = new OAuthSettings();
            settings.AccessTokenUrl(context.Bm("access_token_url"));
            settings.Verifier(context.Bm("verifier"));
            settings.Version(context.Bm("version"));
            settings.User(context.Bm("user"));
            settings.Password(context.Bm("password"));
            settings.Scope(context.Bm("scope"));
            
            settings.ClientId(context.Bm("client_id"));
            settings.ClientSecret(context.Bm("client_secret"));
            settings.LaunchBrowserCmd(context.Bm("launch_browser_cmd"));
            settings.CallbackUrl(context.Bm("callback_url"));
            settings.Token(context.Bm("token"));
            settings.TokenSecret(context.Bm("token_secret"));
			settings.SignMethod(context.Bm("sign_method"));
			settings.GrantType(context.Bm("grant_type"));
			settings.PostData(context.Bm("post_data"));
			settings.Params(StringHelper.Tj(context.FH(), "param:*"));
            settings.authorizeUrl2(context.Bm("authorize_url"));
            settings.requestTokenUrl(context.Bm("request_token_url"));
            settings.OtherOptions(context.Bm("other_options"));
			settings.RefreshToken(context.Bm("refresh_token"));

            settings.LogFile(context.Bm("logfile"));
            settings.Verbosity(context.Bm("verbosity"));
            settings.HideRequestFromLog(StringHelper.Dh(context.Bm("hiderequestfromlogfile"), false));
            
            settings.UseJwt(StringHelper.Dh(context.Bm("oauth_use_jwt"), false));
            settings.JwtIssuer(context.Bm("jwt_issuer"));
            settings.JwtSubject(context.Bm("jwt_subject"));
            settings.JwtAudience(context.Bm("jwt_audience"));
            settings.JwtScope(context.Bm("jwt_scope"));

            // These use the string overloads, so the algorithm name is normalized here, and a
            // jwt_cert_store_type that sT maps to -1 makes FromContext itself throw.
            settings.JwtSignatureAlgorithm(context.Bm("jwt_signature_algorithm"));
            settings.JwtCertStoreType(context.Bm("jwt_cert_store_type"));
            settings.JwtCertStore(context.Bm("jwt_cert_store"));
            settings.JwtCertStorePassword(context.Bm("jwt_cert_store_password"));
            settings.JwtCertSubject(context.Bm("jwt_cert_subject"));
            settings.JwtValidityTime(StringHelper.i(context.Bm("jwt_validity_time"), 3600));

            settings.SslCert(context.Bm("SSLCert"));
            settings.FirewallServer(context.Bm("firewall_server"));
            settings.FirewallType(context.Bm("firewall_type"));
            settings.FirewallUser(context.Bm("firewall_user"));
            settings.FirewallPassword(context.Bm("firewall_password"));
            settings.FirewallPort(context.Bm("firewall_port"));

            settings.ProxyAuto(context.Bm("proxy_auto"));
            settings.ProxyHeader(context.Bm("proxy_authscheme"));
            settings.ProxySslType(context.Bm("proxy_ssltype"));
            settings.ProxyServer(context.Bm("proxy_server"));
            settings.ProxyUser(context.Bm("proxy_user"));
            settings.ProxyPassword(context.Bm("proxy_password"));
            settings.ProxyPort(context.Bm("proxy_port"));
            settings.RecordToFile(context.Bm("recordtofile"));
            
            // The context is stored only after every value has been read and normalized.
            settings.SetContext(context);

            return settings;
        }

        public void SetContext(ActionContext value) {
            context = value; 
        }

		/// <summary>
		/// These "" defaults match what the null-normalizing setters store, so a fresh instance
		/// looks the same as one whose setters were handed null.
		/// </summary>
		private string accessTokenUrl = "";
		
		private string requestTokenUrlValue = "";
		
		private string authorizeUrl = "";
		
		private string verifier = "";
		
		/// <summary>
		/// Default protocol version, the same value Version(null) stores.
		/// </summary>
		private string version = "1.0";
		
		private string user = "";
		
		private string password = "";

		private string scope = "";

		private string clientId = "";

		private string clientSecret = "";

		private string callbackUrl = "";

		private string token = "";

		private string tokenSecret = "";

		private bool useJwt = false;

		private string jwtIssuer = "";

		private string jwtSubject = "";

		private string jwtAudience = "";

		private string jwtScope = "";

		private int jwtCertStoreType = 0;

		private string jwtCertStore = "";

		private string jwtCertStorePassword = "";

		private string jwtCertSubject = "";

		/// <summary>
		/// Stays empty unless set, and JwtAssertionBuilder rejects an empty value as an unknown
		/// algorithm.
		/// </summary>
		private string jwtSignatureAlgorithm = "";

		private int jwtValidityTime = 3600; // seconds

		private int signMethod = 0; // 0 = HMAC-SHA1, 1 = RSA-SHA1, 2 = PLAINTEXT

		private string grantType = "";

		private string postData = "";

		/// <summary>
		/// Params(map) replaces this map rather than merging into it.
		/// </summary>
		private CaseInsensitiveMap parameters = new CaseInsensitiveMap();

		private CaseInsensitiveMap extraParams = new CaseInsensitiveMap();

        private string reserved = "";
        
        /// <summary>
        /// SuccessMessage and FailureMessage return these default texts until they are replaced.
        /// </summary>
        private string successMessage = "OAuth Get Authorization Successful!";
		
        private string failureMessage = "OAuth Get Authorization Failed!";
		
        private string otherOptions = "";

        private string refreshToken = "";

        private string logFile = "";

		private string verbosity = "";

        private int maxRetries = -1;

        private string launchBrowserCmd = "";

        private bool hideRequestFromLog = false; // don't log to the logfile the HTTP request

        private string realm = "";

		private string extraValue = "";

		private string sslCert = "";

		private string firewallServer = "";

		private string firewallType = "";

		private string firewallUser = "";

		private string firewallPassword = "";

		private string firewallPort = "";

		private string proxyAuto = "";

		private string proxyHeader = "";

		private string proxySslType = "";

		private string proxyServer = "";

		private string proxyUser = "";

		private string proxyPassword = "";

		private string proxyPort = "";

		private string recordToFile = "";
    }
}

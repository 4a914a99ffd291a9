/*
 * Holds every setting of one OAuth exchange in an OAuthContext, and supplies the message text and
 * exceptions used around it. CreateFromSettings and CreateFromConfig build a fresh context by
 * reading fixed keys from a ConfigSource or a ConfigReader and passing each value through a
 * setter, so the setters decide the defaults. Most string setters turn null into an empty string
 * and SetVersion turns it into "1.0", while the signing setters map names to codes or short forms.
 * Parameters come from the settings matched by param:* plus an optional state value. A bad
 * jwt_cert_store_type makes the build throw an exception made by OAuthMessages, whose Localize
 * swaps English message text for a stored translation when the language matches.
 */
using System;

namespace RssDataProvider
{
    /// <summary>
    /// Has no members, and its only constructor is private, so no code outside the class can create
    /// an instance.
    /// </summary>
    class ConstantsHolder 
    {
        private ConstantsHolder()
        {
            // Never instantiate this class.
        }
    }

    /// <summary>
    /// A plain settings holder with no logic beyond its setters: it sends no requests itself, and
    /// the fields keep whatever the setters or the two factory methods last put in them.
    /// </summary>
    class OAuthContext
    {
        private string accessTokenUrl = "";
        private string requestTokenUrl = "";
        private string authorizeUrl = "";
        private string verifier = "";
        /// <summary>
        /// Starts at "1.0", the same value SetVersion falls back to on null, so a context that
        /// never had a version set and one given a null version read the same.
        /// </summary>
        private string version = "1.0";
        private string user = "";
        private string password = "";
        private string scope = "";
        //consumerkey
        private string clientId = "";
        //consumersecret
        private string clientSecret = "";
        private string callbackUrl = "";
        private string token = "";
        private string tokenSecret = "";

        /// <summary>
        /// Filled only by SetSettingsSource, which CreateFromSettings calls as its last step; a
        /// context built by CreateFromConfig or by the constructor keeps null here.
        /// </summary>
        private ConfigSource settingsSource = null;
        private bool useJwt = false;
        /// <summary>
        /// Nothing in this class assigns it, so IsSignatureEnabled returns true on every context
        /// built here.
        /// </summary>
        private bool signatureEnabled = true;

        private string jwtIssuer = "";
        private string jwtSubject = "";

        private string jwtAudience = "";
        private string jwtScope = "";

        /// <summary>
        /// Stays 0 unless SetJwtCertStoreType or SetJwtCertStoreTypeByName changes it; the by-name
        /// setter leaves it alone when given null, so a missing jwt_cert_store_type keeps this 0.
        /// </summary>
        private int jwtCertStoreType = 0;
        private string jwtCertStore = "";
        private string jwtCertStorePassword = "";
        private string jwtCertSubject = "";
        private string jwtSignatureAlgorithm = "";
        /// <summary>
        /// Measured in whatever unit its readers use; 3600 here matches the fallback the factories
        /// give StringUtil2.ToInt, so a missing or unparsable jwt_validity_time ends up at the same
        /// number.
        /// </summary>
        private int jwtValidityTime = 3600;

        /// <summary>
        /// 0 is also the code SetSignMethod gives HMAC-SHA1, so an empty or unrecognized
        /// sign_method leaves the context reading exactly like HMAC-SHA1.
        /// </summary>
        private int signMethodCode = 0;
        private string grantType = "";
        /// <summary>
        /// No setter exists in this class, so GetPayload returns null on any context built here.
        /// </summary>
        private byte[] payload = null;

        private string postData = "";

        /// <summary>
        /// Each map is created once per context and the getters return the instance itself, so a
        /// caller that adds entries through a getter changes this context; only parameters can be
        /// swapped for another map, through SetParameters.
        /// </summary>
        private ColumnMap parameters = new ColumnMap();
        private ColumnMap headers = new ColumnMap();
        private ColumnMap responseParams = new ColumnMap();
        private ColumnMap extraParams = new ColumnMap();
        private ColumnMap extraHeaders = new ColumnMap();
        private ColumnMap additionalParameters = new ColumnMap();

        private string legacyOption = "";

        /// <summary>
        /// Fixed texts with getters and no setters, so every context reports the same two messages.
        /// </summary>
        private string authSuccessMessage = "OAuth Authorization Successful!";
        private string authFailureMessage = "OAuth Authorization Failed!";

        private string otherOptions = "";
        private string refreshToken = "";

        private string logFile = "";
        private string verbosity = "";

        private int expiresIn = -1;

        /// <summary>
        /// These start as null, unlike the empty strings above, and nothing in this class assigns
        /// them, so their getters return null here.
        /// </summary>
        private string responseBody;
        private string redirectUri;
        private string launchBrowserCmd = "";
        private bool hideRequestFromLogFile = false;
        private string requestMethod;
        private string requestPath;
        private string sessionNote = "";
        private string customOption = "";
        private string customHeader = "";

        /// <summary>
        /// 120 is also the fallback CreateFromSettings gives for webservertimeout; CreateFromConfig
        /// never reads that key, so its contexts always keep this 120.
        /// </summary>
        private int webServerTimeout = 120;
        private string sslCert = "";
        private string firewallServer = "";
        private string firewallType = "";

        private string firewallUser = "";
        private string firewallPassword = "";
        private string firewallPort = "";
        private string proxyAuto = "";

        private string proxyOption = "";

        private string proxySslType = "";
        private string proxyServer = "";

        private string proxyUser = "";
        private string proxyPassword = "";
        private string proxyPort = "";
        private string recordToFile = "";

        /**************OAuth 2.0**************************/
        private bool extraLogging = false;
        /// <summary>
        /// Has no setter here, so GetJwtAssertionType always returns "assertion" on contexts built
        /// by this class.
        /// </summary>
        private string jwtAssertionType = "assertion";

        public string GetSessionNote()
        {
            return sessionNote;
        }
        public string GetAccessTokenUrl()
        {
            return accessTokenUrl;
        }
        /// <summary>
        /// Null becomes "" before storing, so GetAccessTokenUrl never returns null; most string
        /// setters down to SetJwtCertSubject follow this same guard, which lets the factories pass
        /// configuration.Get results straight through.
        /// </summary>
        public void SetAccessTokenUrl(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.accessTokenUrl = value;
        }
        public string GetRequestTokenUrl()
        {
            return this.requestTokenUrl;
        }
        public void SetRequestTokenUrl(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.requestTokenUrl = value;
        }
        public string GetAuthorizeUrl()
        {
            return this.authorizeUrl;
        }
        public void SetAuthorizeUrl(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.authorizeUrl = value;
        }
        public string GetVerifier()
        {
            return this.verifier;
        }
        public void SetVerifier(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.verifier = value;
        }

        public string GetVersion()
        {
            return this.version;
        }

        /// <summary>
        /// Unlike the other guarded setters, null falls back to "1.0" rather than ""; an empty
        /// string is still stored as given, so only a null keeps the default.
        /// </summary>
        public void SetVersion(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "1.0";
            }
            this.version = value;
        }
        public void SetUser(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.user = value;
        }
        public string GetUser()
        {
            return this.user;
        }
        public void SetPassword(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.password = value;
        }
        public string GetPassword()
        {
            return this.password;
        }
        
        public void SetScope(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.scope = value;
        }
        public string GetScope()
        {
            return this.scope;
        }

        public string GetClientId()
        {
            return this.clientId;
        }
        public void SetClientId(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.clientId = value;
        }
        public string GetClientSecret()
        {
            return this.clientSecret;
        }
        public void SetClientSecret(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.clientSecret = value;
        }

        public string GetLaunchBrowserCmd()
        {
            return this.launchBrowserCmd;
        }
        public void SetLaunchBrowserCmd(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.launchBrowserCmd = value;
        }
        public string GetCallbackUrl()
        {
            return this.callbackUrl;
        }
        public void SetCallbackUrl(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.callbackUrl = value;
        }
        public string GetToken()
        {
            return this.token;
        }
        public void SetToken(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.token = value;
        }
        public string GetTokenSecret()
        {
            return this.tokenSecret;
        }
        public void SetTokenSecret(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.tokenSecret = value;
        }

        public int GetSignMethodCode()
        {
            return this.signMethodCode;
        }
        /// <summary>
        /// Maps a signing name to a number, compared after upper-casing: HMAC-SHA1 gives 0,
        /// RSA-SHA1 1, PLAINTEXT 2 and HMAC-SHA256 3. An empty or unrecognized name changes nothing
        /// and raises no error, so the code from an earlier call, or the initial 0, stays.
        /// </summary>
        public void SetSignMethod(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            cond1 = StringUtil2.IsNullOrEmpty(value);
            if (!cond1)
            {
                // Upper-casing first makes the match ignore case; for example "hmac-sha256"
                // becomes "HMAC-SHA256", fails the HMAC-SHA1 test, passes the next one and sets
                // the code to 3.
                value = value.ToUpper();
                cond1 = !value.Equals("HMAC-SHA1");
                if (!cond1)
                {
                    this.signMethodCode = 0;
                }
                else
                {
                    cond1 = !value.Equals("HMAC-SHA256");
                    if (!cond1)
                    {
                        this.signMethodCode = 3;
                    }
                    else
                    {
                        cond1 = !value.Equals("RSA-SHA1");
                        if (!cond1)
                        {
                            this.signMethodCode = 1;
                        }
                        else
                        {
                            // There is no final else, so a name such as "RSA-SHA256" falls through
                            // every test and leaves signMethodCode as it was.
                            cond1 = !value.Equals("PLAINTEXT");
                            if (!cond1)
                            {
                                this.signMethodCode = 2;
                            }
                        }
                    }
                }
            }
        }

        public string GetGrantType()
        {
            return this.grantType;
        }
        public void SetGrantType(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.grantType = value;
        }
        public string GetPostData()
        {
            return this.postData;
        }
        public void SetPostData(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.postData = value;
        }
        public void SetCustomOption(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.customOption = value;
        }
        public void SetCustomHeader(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.customHeader = value;
        }
        public ColumnMap GetParameters()
        {
            return this.parameters;
        }
        /// <summary>
        /// A null map is replaced by a new empty ColumnMap, so GetParameters never returns null and
        /// the factories can Put the state value into it right after this call.
        /// </summary>
        public void SetParameters(ColumnMap value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = new ColumnMap();
            }
            this.parameters = value;
        }
        public ColumnMap GetHeaders()
        {
            return this.headers;
        }
        public ColumnMap GetResponseParams()
        {
            return this.responseParams;
        }
        public string GetJwtAssertionType()
        {
            return this.jwtAssertionType;
        }
        public bool IsExtraLogging()
        {
            return this.extraLogging;
        }

        public ColumnMap GetAdditionalParameters()
        {
            return this.additionalParameters;
        }
        public string GetLegacyOption()
        {
            return this.legacyOption;
        }
        public void SetLegacyOption(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.legacyOption = value;
        }
        /// <summary>
        /// Reads the flag set from oauth_use_jwt; it is a plain bool with no link to the other JWT
        /// fields, which are filled whether or not it is true.
        /// </summary>
        public bool IsOAuthUseJwt()
        {
            return this.useJwt;
        }
        public void SetUseJwt(bool value)
        {
            this.useJwt = value;
        }

        public string GetJwtIssuer()
        {
            return this.jwtIssuer;
        }
        public void SetJwtIssuer(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtIssuer = value;
        }
        public string GetJwtSubject()
        {
            return this.jwtSubject;
        }
        public void SetJwtSubject(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtSubject = value;
        }
        public ColumnMap GetExtraParams()
        {
            return this.extraParams;
        }
        public ColumnMap GetExtraHeaders()
        {
            return this.extraHeaders;
        }
        public string GetJwtAudience()
        {
            return this.jwtAudience;
        }
        public void SetJwtAudience(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtAudience = value;
        }

        public string GetJwtScope()
        {
            return this.jwtScope;
        }
        public void SetJwtScope(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtScope = value;
        }
        public string GetJwtSignatureAlgorithm()
        {
            return this.jwtSignatureAlgorithm;
        }
        /// <summary>
        /// Upper-cases the name, turns the long form RSA-SHA256 into RS256 and keeps every other
        /// value in its upper-cased form. For example "rsa-sha256" is stored as "RS256", "rs256"
        /// also as "RS256", and null or "" as "". No name is rejected here.
        /// </summary>
        public void SetJwtSignatureAlgorithm(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            value = value.ToUpper();
            cond1 = !value.Equals("RSA-SHA256");
            if (!cond1)
            {
                this.jwtSignatureAlgorithm = "RS256";
            }
            else
            {
                this.jwtSignatureAlgorithm = value;
            }
        }
        public int GetJwtValidityTime()
        {
            return this.jwtValidityTime;
        }
        /// <summary>
        /// Takes the number as given with no range check, so zero or a negative value is stored
        /// unchanged.
        /// </summary>
        public void SetJwtValidityTime(int expTime)
        {
            this.jwtValidityTime = expTime;
        }
        public string GetJwtCertStore()
        {
            return this.jwtCertStore;
        }
        public void SetJwtCertStore(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtCertStore = value;
        }
        public int GetJwtCertStoreType()
        {
            return this.jwtCertStoreType;
        }
        public void SetJwtCertStoreType(int value)
        {
            this.jwtCertStoreType = value;
        }
        /// <summary>
        /// Turns a store type name into its number through StringUtil2.ToCertStoreType and throws
        /// when that returns -1. A null name leaves the current type untouched, whatever the lookup
        /// returned for it.
        /// </summary>
        public void SetJwtCertStoreTypeByName(string value)
        {
            // The lookup runs before the null test, so it receives null as well; only the result
            // for a non-null name is used.
            int val = StringUtil2.ToCertStoreType(value);
            bool cond1 = (value == null);
            if (!cond1)
            {
                cond1 = (val == -1);
                if (cond1)
                {
                    // CreateOAuthException only builds the exception, so the throw here is what
                    // stops the caller; inside a factory it ends the build and the half-filled
                    // context is never returned.
                    throw OAuthMessages.CreateOAuthException("OAuthContextException", "The OAuthJWTCertType value '" + value + "' is invalid.", new object[0]);
                }
                SetJwtCertStoreType(val);
            }
        }
        public string GetJwtCertStorePassword()
        {
            return this.jwtCertStorePassword;
        }
        public void SetJwtCertStorePassword(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtCertStorePassword = value;
        }
        public string GetJwtCertSubject()
        {
            return this.jwtCertSubject;
        }
        public void SetJwtCertSubject(string value)
        {
            bool cond1 = (value == null);
            if (cond1)
            {
                value = "";
            }
            this.jwtCertSubject = value;
        }
        public string GetAuthSuccessMessage()
        {
            return this.authSuccessMessage;
        }
        public string GetAuthFailureMessage()
        {
            return this.authFailureMessage;
        }
        public string GetOtherOptions()
        {
            return this.otherOptions;
        }
        /// <summary>
        /// From here on the setters store the value as given with no null guard, so after a factory
        /// call these getters can return null where the guarded ones above would return "".
        /// </summary>
        public void SetOtherOptions(string value)
        {
            this.otherOptions = value;
        }
        public string GetRefreshToken()
        {
            return this.refreshToken;
        }
        public void SetRefreshToken(string value)
        {
            this.refreshToken = value;
        }
        /// <summary>
        /// There is no matching getter in this class; the value starts at -1 and changes only
        /// through this call.
        /// </summary>
        public void SetExpiresIn(int value)
        {
            this.expiresIn = value;
        }

        public string GetLogFile()
        {
            return this.logFile;
        }
        public void SetLogFile(string value)
        {
            this.logFile = value;
        }
        public string GetVerbosity()
        {
            return this.verbosity;
        }
        public void SetVerbosity(string value)
        {
            this.verbosity = value;
        }
        public bool IsHideRequestFromLogFile()
        {
            return this.hideRequestFromLogFile;
        }
        public void SetHideRequestFromLogFile(bool value)
        {
            this.hideRequestFromLogFile = value;
        }
        public int GetWebServerTimeout()
        {
            return this.webServerTimeout;
        }
        /// <summary>
        /// No range check: zero or a negative timeout is stored as given, and CreateFromSettings
        /// relies on StringUtil2.ToInt for its 120 fallback.
        /// </summary>
        public void SetWebServerTimeout(int value)
        {
            this.webServerTimeout = value;
        }
        public string GetSslCert()
        {
            return this.sslCert;
        }
        public void SetSslCert(string value)
        {
            this.sslCert = value;
        }
        public string GetFirewallServer()
        {
            return this.firewallServer;
        }
        public void SetFirewallServer(string value)
        {
            this.firewallServer = value;
        }
        public string GetFirewallType()
        {
            return this.firewallType;
        }
        public void SetFirewallType(string value)
        {
            this.firewallType = value;
        }
        public string GetFirewallUser()
        {
            return this.firewallUser;
        }
        public void SetFirewallUser(string value)
        {
            this.firewallUser = value;
        }
        public string GetFirewallPassword()
        {
            return this.firewallPassword;
        }
        public void SetFirewallPassword(string value)
        {
            this.firewallPassword = value;
        }
        public string GetFirewallPort()
        {
            return this.firewallPort;
        }
        public void SetFirewallPort(string value)
        {
            this.firewallPort = value;
        }
        public string GetProxyAuto()
        {
            return this.proxyAuto;
        }
        public void SetProxyAuto(string value)
        {
            this.proxyAuto = value;
        }
        public string GetProxyOption()
        {
            return this.proxyOption;
        }
        public void SetProxyOption(string value)
        {
            this.proxyOption = value;
        }
        public string GetProxySslType()
        {
            return this.proxySslType;
        }
        public void SetProxySslType(string value)
        {
            this.proxySslType = value;
        }
        public string GetProxyServer()
        {
            return this.proxyServer;
        }
        public void SetProxyServer(string value)
        {
            this.proxyServer = value;
        }
        public string GetProxyUser()
        {
            return this.proxyUser;
        }
        public void SetProxyUser(string value)
        {
            this.proxyUser = value;
        }
        public string GetProxyPassword()
        {
            return this.proxyPassword;
        }
        public void SetProxyPassword(string value)
        {
            this.proxyPassword = value;
        }
        public string GetProxyPort()
        {
            return this.proxyPort;
        }
        public void SetProxyPort(string value)
        {
            this.proxyPort = value;
        }
        public string GetRecordToFile()
        {
            return this.recordToFile;
        }
        public void SetRecordToFile(string value)
        {
            this.recordToFile = value;
        }

        /// <summary>
        /// Builds a new context from a ConfigSource by reading fixed keys and handing each to its
        /// setter, so every default and normalization comes from those setters. The cert store type
        /// step can throw, and the source itself is kept last so GetSettingsSource can reach it
        /// later.
        /// </summary>
        public static OAuthContext CreateFromSettings(ConfigSource configuration)
        {
            OAuthContext oAuthContext = new OAuthContext();
            oAuthContext.SetAccessTokenUrl(configuration.Get("access_token_url"));
            oAuthContext.SetVerifier(configuration.Get("verifier"));
            oAuthContext.SetVersion(configuration.Get("version"));
            oAuthContext.SetUser(configuration.Get("user"));
            oAuthContext.SetPassword(configuration.Get("password"));
            oAuthContext.SetScope(configuration.Get("scope"));
            oAuthContext.SetClientId(configuration.Get("client_id"));
            oAuthContext.SetClientSecret(configuration.Get("client_secret"));
            oAuthContext.SetLaunchBrowserCmd(configuration.Get("launch_browser_cmd"));
            oAuthContext.SetCallbackUrl(configuration.Get("callback_url"));
            oAuthContext.SetToken(configuration.Get("token"));
            oAuthContext.SetTokenSecret(configuration.Get("token_secret"));
            // An unknown or missing sign_method leaves the code at its initial 0.
            oAuthContext.SetSignMethod(configuration.Get("sign_method"));
            oAuthContext.SetGrantType(configuration.Get("grant_type"));
            oAuthContext.SetPostData(configuration.Get("post_data"));
            // The parameter map is taken from the settings collection that
            // StringUtil2.GetPrefixedValues matches against param:*; this call replaces the
            // context's initial empty map.
            oAuthContext.SetParameters(StringUtil2.GetPrefixedValues(configuration.GetSettings(), "param:*"));
            {
                // Must come after SetParameters: adding state earlier would put it into the
                // initial map, which SetParameters then replaces, and the state value would be
                // lost. An empty or missing state adds nothing.
                if (!StringUtil2.IsNullOrEmpty(configuration.Get("state")))
                {
                    oAuthContext.GetParameters().Put("state", configuration.Get("state"));
                }
            }
            oAuthContext.SetAuthorizeUrl(configuration.Get("authorize_url"));
            oAuthContext.SetRequestTokenUrl(configuration.Get("request_token_url"));

            oAuthContext.SetOtherOptions(configuration.Get("other_options"));
            oAuthContext.SetRefreshToken(configuration.Get("refresh_token"));

            oAuthContext.SetLogFile(configuration.Get("logfile"));
            oAuthContext.SetVerbosity(configuration.Get("verbosity"));
            // Falls back to false when StringUtil2.ToBoolean cannot read a value, so an absent key
            // keeps request logging on its default.
            oAuthContext.SetHideRequestFromLogFile(StringUtil2.ToBoolean(configuration.Get("hiderequestfromlogfile"), false));

            oAuthContext.SetUseJwt(StringUtil2.ToBoolean(configuration.Get("oauth_use_jwt"), false));
            oAuthContext.SetJwtIssuer(configuration.Get("jwt_issuer"));
            oAuthContext.SetJwtSubject(configuration.Get("jwt_subject"));
            oAuthContext.SetJwtAudience(configuration.Get("jwt_audience"));
            oAuthContext.SetJwtScope(configuration.Get("jwt_scope"));
            oAuthContext.SetJwtSignatureAlgorithm(configuration.Get("jwt_signature_algorithm"));

            // May throw on an unknown store type name; the settings before this point are already
            // set, but the exception means no context reaches the caller.
            oAuthContext.SetJwtCertStoreTypeByName(configuration.Get("jwt_cert_store_type"));
            oAuthContext.SetJwtCertStore(configuration.Get("jwt_cert_store"));
            oAuthContext.SetJwtCertStorePassword(configuration.Get("jwt_cert_store_password"));
            oAuthContext.SetJwtCertSubject(configuration.Get("jwt_cert_subject"));
            // StringUtil2.ToInt falls back to 3600 when the key gives no number, matching the
            // field's own initial value.
            oAuthContext.SetJwtValidityTime(StringUtil2.ToInt(configuration.Get("jwt_validity_time"), 3600));

            // Only this factory reads webservertimeout; its fallback of 120 equals the field's
            // initial value.
            oAuthContext.SetWebServerTimeout(StringUtil2.ToInt(configuration.Get("webservertimeout"), 120));

            oAuthContext.SetSslCert(configuration.Get("SSLCert"));
        
            oAuthContext.SetFirewallServer(configuration.Get("firewall_server"));
            oAuthContext.SetFirewallType(configuration.Get("firewall_type"));
            oAuthContext.SetFirewallUser(configuration.Get("firewall_user"));
            oAuthContext.SetFirewallPassword(configuration.Get("firewall_password"));
            oAuthContext.SetFirewallPort(configuration.Get("firewall_port"));

            oAuthContext.SetProxyAuto(configuration.Get("proxy_auto"));
            // The proxy_exceptions key is what fills proxyOption; there is no key named
            // proxy_option here.
            oAuthContext.SetProxyOption(configuration.Get("proxy_exceptions"));
            oAuthContext.SetProxySslType(configuration.Get("proxy_ssltype"));
            oAuthContext.SetProxyServer(configuration.Get("proxy_server"));
            oAuthContext.SetProxyUser(configuration.Get("proxy_user"));
            oAuthContext.SetProxyPassword(configuration.Get("proxy_password"));
            oAuthContext.SetProxyPort(configuration.Get("proxy_port"));

            oAuthContext.SetRecordToFile(configuration.Get("recordtofile"));

            // Kept so later code can read further settings from the same source; CreateFromConfig
            // has no matching step.
            oAuthContext.SetSettingsSource(configuration);

            return oAuthContext;
        }

        /// <summary>
        /// Reads the same keys as CreateFromSettings from a ConfigReader, with the same setters and
        /// defaults, except that webservertimeout is never read, so the timeout stays at 120, and
        /// no settings source is stored, so GetSettingsSource returns null.
        /// </summary>
        public static OAuthContext CreateFromConfig(ConfigReader configuration)
        {
            OAuthContext oAuthContext = new OAuthContext();

            oAuthContext.SetAccessTokenUrl(configuration.Get("access_token_url"));
            oAuthContext.SetVerifier(configuration.Get("verifier"));
            oAuthContext.SetVersion(configuration.Get("version"));
            oAuthContext.SetUser(configuration.Get("user"));
            oAuthContext.SetPassword(configuration.Get("password"));
            oAuthContext.SetScope(configuration.Get("scope"));
            oAuthContext.SetClientId(configuration.Get("client_id"));
            oAuthContext.SetClientSecret(configuration.Get("client_secret"));
            oAuthContext.SetLaunchBrowserCmd(configuration.Get("launch_browser_cmd"));
            oAuthContext.SetCallbackUrl(configuration.Get("callback_url"));
            oAuthContext.SetToken(configuration.Get("token"));
            oAuthContext.SetTokenSecret(configuration.Get("token_secret"));
            oAuthContext.SetSignMethod(configuration.Get("sign_method"));
            oAuthContext.SetGrantType(configuration.Get("grant_type"));
            oAuthContext.SetPostData(configuration.Get("post_data"));
            // Here the reader itself is passed to StringUtil2.GetPrefixedValues, where
            // CreateFromSettings passes configuration.GetSettings().
            oAuthContext.SetParameters(StringUtil2.GetPrefixedValues(configuration, "param:*"));
            {
                // As in CreateFromSettings, state is added only after SetParameters so the
                // replaced map cannot drop it.
                if (!StringUtil2.IsNullOrEmpty(configuration.Get("state")))
                {
                    oAuthContext.GetParameters().Put("state", configuration.Get("state"));
                }
            }
            oAuthContext.SetAuthorizeUrl(configuration.Get("authorize_url"));
            oAuthContext.SetRequestTokenUrl(configuration.Get("request_token_url"));

            oAuthContext.SetOtherOptions(configuration.Get("other_options"));
            oAuthContext.SetRefreshToken(configuration.Get("refresh_token"));

            oAuthContext.SetLogFile(configuration.Get("logfile"));
            oAuthContext.SetVerbosity(configuration.Get("verbosity"));
            oAuthContext.SetHideRequestFromLogFile(StringUtil2.ToBoolean(configuration.Get("hiderequestfromlogfile"), false));

            oAuthContext.SetUseJwt(StringUtil2.ToBoolean(configuration.Get("oauth_use_jwt"), false));
            oAuthContext.SetJwtIssuer(configuration.Get("jwt_issuer"));
            oAuthContext.SetJwtSubject(configuration.Get("jwt_subject"));
            oAuthContext.SetJwtAudience(configuration.Get("jwt_audience"));
            oAuthContext.SetJwtScope(configuration.Get("jwt_scope"));
            oAuthContext.SetJwtSignatureAlgorithm(configuration.Get("jwt_signature_algorithm"));

            oAuthContext.SetJwtCertStoreTypeByName(configuration.Get("jwt_cert_store_type"));
            oAuthContext.SetJwtCertStore(configuration.Get("jwt_cert_store"));
            oAuthContext.SetJwtCertStorePassword(configuration.Get("jwt_cert_store_password"));
            oAuthContext.SetJwtCertSubject(configuration.Get("jwt_cert_subject"));
            oAuthContext.SetJwtValidityTime(StringUtil2.ToInt(configuration.Get("jwt_validity_time"), 3600));

            // The webservertimeout read found in CreateFromSettings has no counterpart between
            // here and the return.
            oAuthContext.SetSslCert(configuration.Get("SSLCert"));

            oAuthContext.SetFirewallServer(configuration.Get("firewall_server"));
            oAuthContext.SetFirewallType(configuration.Get("firewall_type"));
            oAuthContext.SetFirewallUser(configuration.Get("firewall_user"));
            oAuthContext.SetFirewallPassword(configuration.Get("firewall_password"));
            oAuthContext.SetFirewallPort(configuration.Get("firewall_port"));

            oAuthContext.SetProxyAuto(configuration.Get("proxy_auto"));
            oAuthContext.SetProxyOption(configuration.Get("proxy_exceptions"));
            oAuthContext.SetProxySslType(configuration.Get("proxy_ssltype"));
            oAuthContext.SetProxyServer(configuration.Get("proxy_server"));
            oAuthContext.SetProxyUser(configuration.Get("proxy_user"));
            oAuthContext.SetProxyPassword(configuration.Get("proxy_password"));
            oAuthContext.SetProxyPort(configuration.Get("proxy_port"));

            oAuthContext.SetRecordToFile(configuration.Get("recordtofile"));

            // Returned without SetSettingsSource, so the context's settings source stays null.
            return oAuthContext;
        }


        public byte[] GetPayload()
        {
            return this.payload;
        }
        public string GetResponseBody()
        {
            return this.responseBody;
        }
        public string GetRedirectUri()
        {
            return this.redirectUri;
        }
        public string GetRequestMethod()
        {
            return this.requestMethod;
        }
        public string GetRequestPath()
        {
            return this.requestPath;
        }
        /// <summary>
        /// Returns null for contexts not built by CreateFromSettings and never given a source
        /// through SetSettingsSource.
        /// </summary>
        public ConfigSource GetSettingsSource()
        {
            return this.settingsSource;
        }
        public void SetSettingsSource(ConfigSource cfg)
        {
            this.settingsSource = cfg;
        }
        public bool IsSignatureEnabled()
        {
            return this.signatureEnabled;
        }
    }

    /// <summary>
    /// Supplies localized message text and builds OAuth exceptions through ExceptionFactory, with
    /// one shared instance in Instance that both static helpers pass along.
    /// </summary>
    class OAuthMessages : LocalizedBase
    {
        /// <summary>
        /// A single shared object built when the class is first used; FormatMessage and
        /// CreateOAuthException both pass it to ExceptionFactory.
        /// </summary>
        public static OAuthMessages Instance = new OAuthMessages();

        //Language resource
        private TypeMap<string, string> translations = null;

        /// <summary>
        /// Fills the table keyed by the exact English message text, so Localize finds a translation
        /// only when the message matches a key character for character, punctuation included.
        /// </summary>
        protected internal OAuthMessages()
        {
            this.translations = new TypeMap<string, string>();
            {
                this.translations.Put("Timeout. Please try again.", "タイムアウトしました。再度試してください。");
                this.translations.Put("The verifier property must be set before calling this method.", "このメソッドを呼び出す前にVerifierプロパティを設定する必要があります。");
                this.translations.Put("Unknown signature method.", "不明な署名方法。");
                this.translations.Put("Cryptographic packages not available, unable to compute HMAC.", "暗号パッケージは利用不可能です。HMACを計算できません。。");
                this.translations.Put("oauth signature must be specified.", "oauth_signatureを指定する必要があります。");
                this.translations.Put("Unable to set the oauth signature.", "oauth_signatureを設定できません。");
                this.translations.Put("No access token URL specified.", "アクセストークンURLは指定されていません。");
                this.translations.Put("No client Id specified in ClientId property.", "ClientIdプロパティにクライアントIDは指定されていません。");
                this.translations.Put("No client secret specified in ClientSecret property.", "ClientSecretプロパティにクライアントコードは指定されていません。");
                this.translations.Put("Invalid authorization grant type.", "無効な承認許可タイプ。");
                this.translations.Put("RefreshToken is required to refresh the access token.", "アクセストークンを更新するにはRefreshTokenが必要です。");
                this.translations.Put("No request token URL specified.", "リクエストトークンURLは指定されていません。");
                this.translations.Put("No authorization URL specified.", "承認URLは指定されていません。");
                this.translations.Put("No token specified in Token property.", "Tokenプロパティにトークンは指定されていません。");
                this.translations.Put("Invalid URL.", "無効なURL。");
                this.translations.Put("Invalid CallbackURL '{0}'. Protocol scheme must be specified.", "無効なCallbackURL '{0}'。プロトコルスキームを指定する必要があります。");
                this.translations.Put("Unknown JWT signature algorithm.", "不明なJWT署名アルゴリズム。");
                this.translations.Put("The OAuth JWT Issuer, OAuth JWT Scope, OAuth JWT Audience properties must be specified.", "OAuth JWT Issuer、OAuth JWT Scope、OAuth JWT Audienceプロパティを指定する必要があります。");
                this.translations.Put("The OAuth JWT Store Path, OAuth JWT Store Password, OAuth JWT Scope properties must be specified.", "OAuth JWT Store Path、OAuth JWT Store Password、OAuth JWT Scopeプロパティを指定する必要があります。");

                this.translations.Put("Invalid URL.", "無効なURL。");
                this.translations.Put("The RSA-SHA1 oauth signature must be specified.", "RSA-SHA1 oauth_signatureを指定する必要があります。");
                this.translations.Put("Unable to set the oauth signature.", "OAuth署名を設定できません。");
                // This entry maps the message to the same English text, so Localize returns that
                // message unchanged either way.
                this.translations.Put("No AuthorizationCode specified.", "No AuthorizationCode specified.");
            }
        }

        /// <summary>
        /// Returns the translation of message when language equals ExceptionFactory.arz and the
        /// table holds a non-empty entry for it, and otherwise returns message itself, so unknown
        /// messages and other languages pass through untouched.
        /// </summary>
        public string Localize(string language, string message)
        {
            string text = message;
            // Equals is called on language, so a null language throws NullReferenceException
            // instead of falling back to the message.
            bool cond1 = language.Equals(ExceptionFactory.arz);
            if (cond1)
            {
                string sVal = this.translations.Get(message);
                // A missing key or an empty translation keeps the original text, so a message is
                // never replaced by an empty string.
                cond1 = StringUtil2.IsNullOrEmpty(sVal);
                if (!cond1)
                {
                    text = sVal;
                }
            }
            return text;
        }

        /// <summary>
        /// Passes the shared Instance, the message and its arguments to ExceptionFactory and
        /// returns its result unchanged.
        /// </summary>
        public static string FormatMessage(string message, params object[] args)
        {
            return ExceptionFactory.h(OAuthMessages.Instance, message, args);
        }

        /// <summary>
        /// Only builds and returns the exception; callers throw it themselves, as
        /// SetJwtCertStoreTypeByName does with the code "OAuthContextException" and no arguments.
        /// </summary>
        public static CacheException CreateOAuthException(string code, string message, params object[] args)
        {
            return ExceptionFactory.u(OAuthMessages.Instance, code, message, args);
        }
    }
}

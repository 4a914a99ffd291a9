/*
 * Holds the settings for one OAuth exchange and supplies the localized text for OAuth error
 * messages. OAuthContext is filled in one pass by CreateFromSettings or CreateFromParameters. Each
 * of these reads a fixed set of keys and sends every value through a setter that normalizes null,
 * converts text codes or applies a default. The rest of the program then reads the values back
 * through the Get methods. Most string setters turn null into an empty string, while the firewall,
 * proxy, logging and message setters store whatever they are given. OAuthMessages exposes a shared
 * static Instance whose Translate can swap an English message for Japanese text, and whose static
 * helpers pass that instance to Localizer.
 */
namespace ODataProvider {

    // The OAuth settings and messages; the OAuth callback listener (with its embedded certificate)
    // is in EvdeFen.BSS.BaseODataEntity.cs.

    internal class OAuthHelper {
        /// <summary>
        /// The private constructor keeps code outside the class from creating OAuthHelper
        /// instances; the class declares no other members.
        /// </summary>
        private OAuthHelper (){}
    }

    /// <summary>
    /// A flat set of OAuth, JWT, proxy, firewall and logging options, each backed by a private
    /// field and exposed through Get and Set method pairs rather than properties. Every field has
    /// an initializer further down, so a context made by the public constructor already holds
    /// working defaults: version "1.0", a JWT validity of 3600, a web server timeout of 120, and
    /// empty strings or empty stores elsewhere.
    /// </summary>
    internal class OAuthContext {
        /// <summary>
        /// The CommandArguments the context was read from. CreateFromSettings stores it as its
        /// final step, while CreateFromParameters leaves it null, so callers of GetSettings must
        /// allow for null.
        /// </summary>
        private CommandArguments settings;
        private byte[] certificateData;
        private string clientCertificate;
        private string stateValue;
        private string nonce;
        private string sessionId;

        public string GetPendingState(){
            return pendingState;
        }

        public string GetAccessTokenUrl(){
            return accessTokenUrl;
        }

        /// <summary>
        /// Like most string setters below, this one replaces null with an empty string before
        /// storing it. Together with the "" initializer, this means the matching getter never
        /// returns null. An explicit empty string is stored as it is and is not treated as unset.
        /// </summary>
        public void SetAccessTokenUrl(string value){
            if (value == null){
                value = "";
            }
            accessTokenUrl = value;
        }

        public string GetRequestTokenUrl(){
            return requestTokenUrl;
        }

        public void SetRequestTokenUrl(string value){
            if (value == null){
                value = "";
            }
            requestTokenUrl = value;
        }

        public string GetAuthorizeUrl(){
            return authorizeUrl;
        }

        public void SetAuthorizeUrl(string value){
            if (value == null){
                value = "";
            }
            authorizeUrl = value;
        }

        public string GetVerifier(){
            return verifier;
        }

        public void SetVerifier(string value){
            if (value == null){
                value = "";
            }
            verifier = value;
        }

        public string GetVersion(){
            return this.version;
        }

        /// <summary>
        /// Null falls back to "1.0", the same as the field initializer, rather than to an empty
        /// string. An explicit empty string is still stored as empty, so only a missing setting
        /// gets the default version.
        /// </summary>
        public void SetVersion(string value){
            if (value == null){
                value = "1.0";
            }
            this.version = value;
        }

        public void SetUser(string value){
            if (value == null){
                value = "";
            }
            this.user = value;
        }

        public string GetUser(){
            return this.user;
        }

        public void SetPassword(string value){
            if (value == null){
                value = "";
            }
            password = value;
        }

        public string GetPassword(){
            return password;
        }

        public void SetScope(string value){
            if (value == null){
                value = "";
            }
            scope = value;
        }

        public string GetScope(){
            return scope;
        }

        public string GetClientId(){
            return clientId;
        }

        public void SetClientId(string value){
            if (value == null){
                value = "";
            }
            clientId = value;
        }

        public string GetClientSecret(){
            return clientSecret;
        }

        public void SetClientSecret(string value){
            if (value == null){
                value = "";
            }
            clientSecret = value;
        }

        public string GetLaunchBrowserCmd(){
            return launchBrowserCmd;
        }

        public void SetLaunchBrowserCmd(string value){
            if (value == null){
                value = "";
            }
            launchBrowserCmd = value;
        }

        public string GetCallbackUrl(){
            return callbackUrl;
        }

        public void SetCallbackUrl(string value){
            if (value == null){
                value = "";
            }
            callbackUrl = value;
        }

        public string GetToken(){
            return token;
        }

        public void SetToken(string value){
            if (value == null){
                value = "";
            }
            token = value;
        }

        public string GetTokenSecret(){
            return tokenSecret;
        }

        public void SetTokenSecret(string value){
            if (value == null){
                value = "";
            }
            tokenSecret = value;
        }

        /// <summary>
        /// Returns the numeric code chosen by SetSignMethod: 0 for HMAC-SHA1, 1 for RSA-SHA1, 2 for
        /// PLAINTEXT and 3 for HMAC-SHA256. The field starts at 0, so a context whose method was
        /// never set reports the HMAC-SHA1 code.
        /// </summary>
        public int GetSignMethodCode(){
            return signMethod;
        }

        /// <summary>
        /// Matching ignores case because the text is upper-cased before the comparisons; for
        /// example, "hmac-sha256" becomes "HMAC-SHA256" and selects 3. Null, empty and unrecognized
        /// names such as "RSA-SHA256" match no branch, so the previous code stays in place and no
        /// error is raised.
        /// </summary>
        public void SetSignMethod(string value){
            if (value == null){
                value = "";
            }
            // After the null check above, this single test covers both missing and empty input,
            // skipping the upper-casing and every comparison.
            if (!StringHelper.IsNullOrEmpty(value)){
                value = value.ToUpper();
                if (value.Equals("HMAC-SHA1")){
                    signMethod = 0;
                } else if (value.Equals("HMAC-SHA256")){
                    signMethod = 3;
                } else if (value.Equals("RSA-SHA1")){
                    signMethod = 1;
                } else if (value.Equals("PLAINTEXT")){
                    signMethod = 2;
                }
            }
        }

        public string GetGrantType(){
            return grantType;
        }

        public void SetGrantType(string value){
            if (value == null){
                value = "";
            }
            grantType = value;
        }

        public string GetPostData(){
            return postData;
        }

        public void SetPostData(string value){
            if (value == null){
                value = "";
            }
            postData = value;
        }

        public string GetAuthorizationHeader(){
            return authorizationHeader;
        }

        public void SetAuthorizationHeader(string value){
            if (value == null){
                value = "";
            }
            authorizationHeader = value;
        }

        public void SetLocalRedirect(string value){
            if (value == null){
                value = "";
            }
            localRedirect = value;
        }

        /// <summary>
        /// Returns the store assigned by SetParameters, or the initial empty store. The factories
        /// add the state entry to this store directly through the returned reference.
        /// </summary>
        public NameValueStore GetParameters(){
            return parameters;
        }

        /// <summary>
        /// Null is replaced by a fresh empty store, so GetParameters can always be dereferenced.
        /// The factories rely on this when they add the state entry right after calling this setter
        /// with the result of StringHelper.UZ.
        /// </summary>
        public void SetParameters(NameValueStore value){
            if (value == null){
                value = new NameValueStore();
            }
            parameters = value;
        }

        public NameValueStore GetCustomHeaders(){
            return customHeaders;
        }

        public NameValueStore GetExtraParameters(){
            return extraParameters;
        }

        public void SetExtraParameters(NameValueStore value){
            if (value == null){
                value = new NameValueStore();
            }
            extraParameters = value;
        }

        public string GetAssertionType(){
            return assertionType;
        }

        public bool IsTokenValid(){
            return tokenValid;
        }

        public NameValueStore GetResponseParameters(){
            return responseParameters;
        }

        public string GetDescription(){
            return description;
        }

        public void SetDescription(string value){
            if (value == null){
                value = "";
            }
            description = value;
        }

        public bool GetUseJwt(){
            return useJwt;
        }

        public void SetUseJwt(bool value){
            useJwt = value;
        }

        public string GetJwtIssuer(){
            return this.jwtIssuer;
        }

        public void SetJwtIssuer(string value){
            if (value == null){
                value = "";
            }
            this.jwtIssuer = value;
        }

        public string GetJwtSubject(){
            return this.jwtSubject;
        }

        public void SetJwtSubject(string value){
            if (value == null){
                value = "";
            }
            this.jwtSubject = value;
        }

        public NameValueStore GetSessionData(){
            return sessionData;
        }

        public NameValueStore GetTokenData(){
            return tokenData;
        }

        public string GetJwtAudience(){
            return jwtAudience;
        }

        public void SetJwtAudience(string value){
            if (value == null){
                value = "";
            }
            jwtAudience = value;
        }

        public string GetJwtScope(){
            return jwtScope;
        }

        public void SetJwtScope(string value){
            if (value == null){
                value = "";
            }
            jwtScope = value;
        }

        public string GetJwtSignatureAlgorithm(){
            return jwtSignatureAlgorithm;
        }

        /// <summary>
        /// Upper-cases the name, then maps "RSA-SHA256" in any case to "RS256". Every other value
        /// is kept in its upper-cased form, so "rs384" is stored as "RS384", and null or empty ends
        /// up as "". No check against a list of known algorithms happens here.
        /// </summary>
        public void SetJwtSignatureAlgorithm(string value){
            if (value == null){
                value = "";
            }
            value = value.ToUpper();
            if (value.Equals("RSA-SHA256")){
                jwtSignatureAlgorithm = "RS256";
            } else{
                jwtSignatureAlgorithm = value;
            }
        }

        public int GetJwtValidityTime(){
            return jwtValidityTime;
        }

        /// <summary>
        /// Stored without a range check, so zero or negative values pass through unchanged. Both
        /// factories pass 3600 to StringHelper.ToInt as the fallback, matching the field
        /// initializer.
        /// </summary>
        public void SetJwtValidityTime(int value){
            jwtValidityTime = value;
        }

        public string GetJwtCertStore(){
            return jwtCertStore;
        }

        public void SetJwtCertStore(string value){
            if (value == null){
                value = "";
            }
            jwtCertStore = value;
        }

        /// <summary>
        /// The integer store type, 0 unless changed, set either directly or from a name by
        /// SetJwtCertStoreTypeName.
        /// </summary>
        public int GetJwtCertStoreType(){
            return jwtCertStoreType;
        }

        public void SetJwtCertStoreType(int value){
            jwtCertStoreType = value;
        }

        /// <summary>
        /// Turns a store type name into the integer code stored by SetJwtCertStoreType.
        /// StringHelper.WY runs on the value before the null test. A null value then returns
        /// without touching the current type, which stays at 0 unless it was set earlier. A result
        /// of -1 raises an exception quoting the rejected text. The factories call this midway, so
        /// such a name aborts the whole construction and no context is returned.
        /// </summary>
        public void SetJwtCertStoreTypeName(string value){
            int storeType = StringHelper.WY(value);
            if (value == null){
                return;
            }
            if (storeType == -1){
                // The rejected value is joined directly into the message text, and the argument
                // array is empty.
                throw OAuthMessages.CreateException("OAuthContextException", "The OAuthJWTCertType value '"+value+"' is invalid.", new object[0]);
            }
            SetJwtCertStoreType(storeType);
        }

        public string GetJwtCertStorePassword(){
            return jwtCertStorePassword;
        }

        public void SetJwtCertStorePassword(string value){
            if (value == null){
                value = "";
            }
            jwtCertStorePassword = value;
        }

        public string GetJwtCertSubject(){
            return jwtCertSubject;
        }

        public void SetJwtCertSubject(string value){
            if (value == null){
                value = "";
            }
            jwtCertSubject = value;
        }

        public string GetSuccessMessage(){
            return this.successMessage;
        }

        /// <summary>
        /// Unlike the setters above, this one and every remaining setter down to SetRecordToFile
        /// store their argument as given. Null therefore replaces the default, and the getter can
        /// then return null.
        /// </summary>
        public void SetSuccessMessage(string value){
            this.successMessage = value;
        }

        public string GetFailureMessage(){
            return this.failureMessage;
        }

        public void SetFailureMessage(string value){
            this.failureMessage = value;
        }

        public string GetOtherOptions(){
            return otherOptions;
        }

        public void SetOtherOptions(string value){
            otherOptions = value;
        }

        public string GetRefreshToken(){
            return refreshToken;
        }

        public void SetRefreshToken(string value){
            refreshToken = value;
        }

        public void SetTokenExpiresIn(int value){
            tokenExpiresIn = value;
        }

        public string GetLogFile(){
            return logFile;
        }

        public void SetLogFile(string value){
            logFile = value;
        }

        public string GetVerbosity(){
            return verbosity;
        }

        public void SetVerbosity(string value){
            verbosity = value;
        }

        public bool GetHideRequestFromLogFile(){
            return hideRequestFromLogFile;
        }

        public void SetHideRequestFromLogFile(bool value){
            hideRequestFromLogFile = value;
        }

        /// <summary>
        /// Defaults to 120. CreateFromSettings reads "webservertimeout" with 120 as the ToInt
        /// fallback, while CreateFromParameters never calls SetWebServerTimeout, so contexts built
        /// there keep 120.
        /// </summary>
        public int GetWebServerTimeout(){
            return webServerTimeout;
        }

        public void SetWebServerTimeout(int value){
            webServerTimeout = value;
        }

        public string GetSslCert(){
            return sslCert;
        }

        public void SetSslCert(string value){
            sslCert = value;
        }

        public string GetFirewallServer(){
            return firewallServer;
        }

        public void SetFirewallServer(string value){
            firewallServer = value;
        }

        public string GetFirewallType(){
            return firewallType;
        }

        public void SetFirewallType(string value){
            firewallType = value;
        }

        public string GetFirewallUser(){
            return firewallUser;
        }

        public void SetFirewallUser(string value){
            firewallUser = value;
        }

        public string GetFirewallPassword(){
            return firewallPassword;
        }

        public void SetFirewallPassword(string value){
            firewallPassword = value;
        }

        public string GetFirewallPort(){
            return firewallPort;
        }

        public void SetFirewallPort(string value){
            firewallPort = value;
        }

        public string GetProxyAuto(){
            return proxyAuto;
        }

        public void SetProxyAuto(string value){
            proxyAuto = value;
        }

        public string GetProxySetting(){
            return proxySetting;
        }

        public void SetProxySetting(string value){
            proxySetting = value;
        }

        public string GetProxySslType(){
            return proxySslType;
        }

        public void SetProxySslType(string value){
            proxySslType = value;
        }

        public string GetProxyServer(){
            return proxyServer;
        }

        public void SetProxyServer(string value){
            proxyServer = value;
        }

        public string GetProxyUser(){
            return proxyUser;
        }

        public void SetProxyUser(string value){
            proxyUser = value;
        }

        public string GetProxyPassword(){
            return proxyPassword;
        }

        public void SetProxyPassword(string value){
            proxyPassword = value;
        }

        public string GetProxyPort(){
            return proxyPort;
        }

        public void SetProxyPort(string value){
            proxyPort = value;
        }

        public string GetRecordToFile(){
            return recordToFile;
        }

        public void SetRecordToFile(string value){
            recordToFile = value;
        }

        /// <summary>
        /// Builds a context from command-line style settings, reading each option with GetVariable
        /// and handing it to the matching setter. An absent option therefore gets that setter's
        /// null handling: an empty string, "1.0" for version, or the previous sign method code.
        /// Boolean and integer options go through StringHelper.ToBool and StringHelper.ToInt with
        /// false, 3600 and 120, the same values as the field initializers. The settings argument
        /// must not be null, since GetVariable is called on it straight away.
        /// </summary>
        public static OAuthContext CreateFromSettings(CommandArguments settings){
            OAuthContext context = new OAuthContext();
            context.SetAccessTokenUrl(settings.GetVariable("access_token_url"));
            context.SetVerifier(settings.GetVariable("verifier"));
            context.SetVersion(settings.GetVariable("version"));
            context.SetUser(settings.GetVariable("user"));
            context.SetPassword(settings.GetVariable("password"));
            context.SetScope(settings.GetVariable("scope"));
            context.SetClientId(settings.GetVariable("client_id"));
            context.SetClientSecret(settings.GetVariable("client_secret"));
            context.SetLaunchBrowserCmd(settings.GetVariable("launch_browser_cmd"));
            context.SetCallbackUrl(settings.GetVariable("callback_url"));
            context.SetToken(settings.GetVariable("token"));
            context.SetTokenSecret(settings.GetVariable("token_secret"));
            context.SetSignMethod(settings.GetVariable("sign_method"));
            context.SetGrantType(settings.GetVariable("grant_type"));
            context.SetPostData(settings.GetVariable("post_data"));
            // Collects the variables matching "param:*" into the parameter store through
            // StringHelper.UZ; a null result becomes an empty store inside SetParameters.
            context.SetParameters(StringHelper.UZ(settings.GetVariables(), "param:*"));
            // The state entry must be added after SetParameters, because that call replaces the
            // store, and an entry added earlier would be lost with the old one. An empty or
            // missing state adds nothing.
            if (!StringHelper.IsNullOrEmpty(settings.GetVariable("state"))){
                context.GetParameters().s("state", settings.GetVariable("state"));
            }
            context.SetAuthorizeUrl(settings.GetVariable("authorize_url"));
            context.SetRequestTokenUrl(settings.GetVariable("request_token_url"));
            context.SetOtherOptions(settings.GetVariable("other_options"));
            context.SetRefreshToken(settings.GetVariable("refresh_token"));
            context.SetLogFile(settings.GetVariable("logfile"));
            context.SetVerbosity(settings.GetVariable("verbosity"));
            // Both flags pass false to ToBool as the fallback, matching their field initializers.
            context.SetHideRequestFromLogFile(StringHelper.ToBool(settings.GetVariable("hiderequestfromlogfile"), false));
            context.SetUseJwt(StringHelper.ToBool(settings.GetVariable("oauth_use_jwt"), false));
            context.SetJwtIssuer(settings.GetVariable("jwt_issuer"));
            context.SetJwtSubject(settings.GetVariable("jwt_subject"));
            context.SetJwtAudience(settings.GetVariable("jwt_audience"));
            context.SetJwtScope(settings.GetVariable("jwt_scope"));
            context.SetJwtSignatureAlgorithm(settings.GetVariable("jwt_signature_algorithm"));
            // This call can throw for an unknown store type name, in which case the options after
            // it are never read and no context is returned.
            context.SetJwtCertStoreTypeName(settings.GetVariable("jwt_cert_store_type"));
            context.SetJwtCertStore(settings.GetVariable("jwt_cert_store"));
            context.SetJwtCertStorePassword(settings.GetVariable("jwt_cert_store_password"));
            context.SetJwtCertSubject(settings.GetVariable("jwt_cert_subject"));
            context.SetJwtValidityTime(StringHelper.ToInt(settings.GetVariable("jwt_validity_time"), 3600));
            context.SetWebServerTimeout(StringHelper.ToInt(settings.GetVariable("webservertimeout"), 120));
            // The key here is "SSLCert" in mixed case, unlike the lower-case keys around it, so
            // the option must be named exactly this way in the settings.
            context.SetSslCert(settings.GetVariable("SSLCert"));
            context.SetFirewallServer(settings.GetVariable("firewall_server"));
            context.SetFirewallType(settings.GetVariable("firewall_type"));
            context.SetFirewallUser(settings.GetVariable("firewall_user"));
            context.SetFirewallPassword(settings.GetVariable("firewall_password"));
            context.SetFirewallPort(settings.GetVariable("firewall_port"));
            context.SetProxyAuto(settings.GetVariable("proxy_auto"));
            // The value under "proxy_authscheme" is stored through SetProxySetting, so
            // GetProxySetting returns the proxy auth scheme text.
            context.SetProxySetting(settings.GetVariable("proxy_authscheme"));
            context.SetProxySslType(settings.GetVariable("proxy_ssltype"));
            context.SetProxyServer(settings.GetVariable("proxy_server"));
            context.SetProxyUser(settings.GetVariable("proxy_user"));
            context.SetProxyPassword(settings.GetVariable("proxy_password"));
            context.SetProxyPort(settings.GetVariable("proxy_port"));
            context.SetRecordToFile(settings.GetVariable("recordtofile"));
            // Stored last, after every value has been copied, so GetSettings also gives access to
            // options that have no field of their own.
            context.SetSettings(settings);
            return context;
        }

        /// <summary>
        /// Reads the same keys from a BuilderState through GetValue, in the same order and through
        /// the same setters, with two differences. "webservertimeout" is not read, so the timeout
        /// stays at 120, and SetSettings is not called, so GetSettings returns null. An unknown JWT
        /// certificate store type name throws here as well.
        /// </summary>
        public static OAuthContext CreateFromParameters(BuilderState parameters){
            OAuthContext context = new OAuthContext();
            context.SetAccessTokenUrl(parameters.GetValue("access_token_url"));
            context.SetVerifier(parameters.GetValue("verifier"));
            context.SetVersion(parameters.GetValue("version"));
            context.SetUser(parameters.GetValue("user"));
            context.SetPassword(parameters.GetValue("password"));
            context.SetScope(parameters.GetValue("scope"));
            context.SetClientId(parameters.GetValue("client_id"));
            context.SetClientSecret(parameters.GetValue("client_secret"));
            context.SetLaunchBrowserCmd(parameters.GetValue("launch_browser_cmd"));
            context.SetCallbackUrl(parameters.GetValue("callback_url"));
            context.SetToken(parameters.GetValue("token"));
            context.SetTokenSecret(parameters.GetValue("token_secret"));
            context.SetSignMethod(parameters.GetValue("sign_method"));
            context.SetGrantType(parameters.GetValue("grant_type"));
            context.SetPostData(parameters.GetValue("post_data"));
            // StringHelper.UZ is given the BuilderState itself here, rather than a separate
            // variables collection as in CreateFromSettings.
            context.SetParameters(StringHelper.UZ(parameters, "param:*"));
            // As in CreateFromSettings, this must follow SetParameters so that the state entry
            // lands in the store that is kept.
            if (!StringHelper.IsNullOrEmpty(parameters.GetValue("state"))){
                context.GetParameters().s("state", parameters.GetValue("state"));
            }
            context.SetAuthorizeUrl(parameters.GetValue("authorize_url"));
            context.SetRequestTokenUrl(parameters.GetValue("request_token_url"));
            context.SetOtherOptions(parameters.GetValue("other_options"));
            context.SetRefreshToken(parameters.GetValue("refresh_token"));
            context.SetLogFile(parameters.GetValue("logfile"));
            context.SetVerbosity(parameters.GetValue("verbosity"));
            context.SetHideRequestFromLogFile(StringHelper.ToBool(parameters.GetValue("hiderequestfromlogfile"), false));
            context.SetUseJwt(StringHelper.ToBool(parameters.GetValue("oauth_use_jwt"), false));
            context.SetJwtIssuer(parameters.GetValue("jwt_issuer"));
            context.SetJwtSubject(parameters.GetValue("jwt_subject"));
            context.SetJwtAudience(parameters.GetValue("jwt_audience"));
            context.SetJwtScope(parameters.GetValue("jwt_scope"));
            context.SetJwtSignatureAlgorithm(parameters.GetValue("jwt_signature_algorithm"));
            context.SetJwtCertStoreTypeName(parameters.GetValue("jwt_cert_store_type"));
            context.SetJwtCertStore(parameters.GetValue("jwt_cert_store"));
            context.SetJwtCertStorePassword(parameters.GetValue("jwt_cert_store_password"));
            context.SetJwtCertSubject(parameters.GetValue("jwt_cert_subject"));
            context.SetJwtValidityTime(StringHelper.ToInt(parameters.GetValue("jwt_validity_time"), 3600));
            context.SetSslCert(parameters.GetValue("SSLCert"));
            context.SetFirewallServer(parameters.GetValue("firewall_server"));
            context.SetFirewallType(parameters.GetValue("firewall_type"));
            context.SetFirewallUser(parameters.GetValue("firewall_user"));
            context.SetFirewallPassword(parameters.GetValue("firewall_password"));
            context.SetFirewallPort(parameters.GetValue("firewall_port"));
            context.SetProxyAuto(parameters.GetValue("proxy_auto"));
            context.SetProxySetting(parameters.GetValue("proxy_authscheme"));
            context.SetProxySslType(parameters.GetValue("proxy_ssltype"));
            context.SetProxyServer(parameters.GetValue("proxy_server"));
            context.SetProxyUser(parameters.GetValue("proxy_user"));
            context.SetProxyPassword(parameters.GetValue("proxy_password"));
            context.SetProxyPort(parameters.GetValue("proxy_port"));
            context.SetRecordToFile(parameters.GetValue("recordtofile"));
            return context;
        }

        public byte[] GetCertificateData(){
            return certificateData;
        }

        public string GetClientCertificate(){
            return clientCertificate;
        }

        public string GetStateValue(){
            return stateValue;
        }

        public string GetNonce(){
            return nonce;
        }

        public string GetSessionId(){
            return sessionId;
        }

        public CommandArguments GetSettings(){
            return settings;
        }

        public void SetSettings(CommandArguments value){
            settings = value;
        }

        public bool IsEnabled(){
            return enabled;
        }

        /// <summary>
        /// Defaults for every option. They matter for keys a factory skips and for setters that
        /// store null as given. The int and bool values here match the fallbacks the factories pass
        /// to ToInt and ToBool.
        /// </summary>
        private string accessTokenUrl = "";
        private string requestTokenUrl = "";
        private string authorizeUrl = "";
        private string verifier = "";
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
        private bool enabled = true;
        private string jwtIssuer = "";
        private string jwtSubject = "";
        private string jwtAudience = "";
        private string jwtScope = "";
        private int jwtCertStoreType = 0;
        private string jwtCertStore = "";
        private string jwtCertStorePassword = "";
        private string jwtCertSubject = "";
        private string jwtSignatureAlgorithm = "";
        private int jwtValidityTime = 3600;
        /// <summary>
        /// 0 is the HMAC-SHA1 code in SetSignMethod's mapping.
        /// </summary>
        private int signMethod = 0;
        private string grantType = "";
        private string postData = "";
        private NameValueStore parameters = new NameValueStore();
        private NameValueStore customHeaders = new NameValueStore();
        private NameValueStore extraParameters = new NameValueStore();
        private NameValueStore sessionData = new NameValueStore();
        private NameValueStore tokenData = new NameValueStore();
        private NameValueStore responseParameters = new NameValueStore();
        private string description = "";
        /// <summary>
        /// Default texts returned by GetSuccessMessage and GetFailureMessage until replaced;
        /// neither factory sets them.
        /// </summary>
        private string successMessage = "OAuth Authorization Successful!";
        private string failureMessage = "OAuth Authorization Failed!";
        private string otherOptions = "";
        private string refreshToken = "";
        private string logFile = "";
        private string verbosity = "";
        private int tokenExpiresIn = -1;
        private string launchBrowserCmd = "";
        private bool hideRequestFromLogFile = false;
        private string pendingState = "";
        private string authorizationHeader = "";
        private string localRedirect = "";
        private int webServerTimeout = 120;
        private string sslCert = "";
        private string firewallServer = "";
        private string firewallType = "";
        private string firewallUser = "";
        private string firewallPassword = "";
        private string firewallPort = "";
        private string proxyAuto = "";
        private string proxySetting = "";
        private string proxySslType = "";
        private string proxyServer = "";
        private string proxyUser = "";
        private string proxyPassword = "";
        private string proxyPort = "";
        private string recordToFile = "";
        private bool tokenValid = false;
        private string assertionType = "assertion";
        public OAuthContext (){}
    }

    /// <summary>
    /// Supplies Japanese text for OAuth messages. Each English message is paired with its Japanese
    /// rendering in the constructor. Translate falls back to the English wording whenever it gets
    /// no non-empty translation back. The static helpers pass the shared Instance to Localizer, so
    /// this table is the one they use.
    /// </summary>
    internal class OAuthMessages : LocalizableBase {
        /// <summary>
        /// Filled by the constructor; afterwards Translate only reads it.
        /// </summary>
        private StringDictionary<string, string> translations = null;

        /// <summary>
        /// Each O call pairs an English message text with its Japanese rendering. A message only
        /// changes in Translate when the caller's text is one of these first arguments, exactly as
        /// written.
        /// </summary>
        protected internal OAuthMessages (){
            translations = new StringDictionary<string, string>();
            translations.O("Timeout. Please try again.", "タイムアウトしました。再度試してください。");
            translations.O("The verifier property must be set before calling this method.", "このメソッドを呼び出す前にVerifierプロパティを設定する必要があります。");
            translations.O("Unknown signature method.", "不明な署名方法。");
            translations.O("Cryptographic packages not available, unable to compute HMAC.", "暗号パッケージは利用不可能です。HMACを計算できません。。");
            translations.O("oauth signature must be specified.", "oauth_signatureを指定する必要があります。");
            translations.O("Unable to set the oauth signature.", "oauth_signatureを設定できません。");
            translations.O("No access token URL specified.", "アクセストークンURLは指定されていません。");
            translations.O("No client Id specified in ClientId property.", "ClientIdプロパティにクライアントIDは指定されていません。");
            translations.O("No client secret specified in ClientSecret property.", "ClientSecretプロパティにクライアントコードは指定されていません。");
            translations.O("Invalid authorization grant type.", "無効な承認許可タイプ。");
            translations.O("RefreshToken is required to refresh the access token.", "アクセストークンを更新するにはRefreshTokenが必要です。");
            translations.O("No request token URL specified.", "リクエストトークンURLは指定されていません。");
            translations.O("No authorization URL specified.", "承認URLは指定されていません。");
            translations.O("No token specified in Token property.", "Tokenプロパティにトークンは指定されていません。");
            translations.O("Invalid URL.", "無効なURL。");
            translations.O("Invalid CallbackURL '{0}'. Protocol scheme must be specified.", "無効なCallbackURL '{0}'。プロトコルスキームを指定する必要があります。");
            translations.O("Unknown JWT signature algorithm.", "不明なJWT署名アルゴリズム。");
            translations.O("The OAuth JWT Issuer, OAuth JWT Scope, OAuth JWT Audience properties must be specified.", "OAuth JWT Issuer、OAuth JWT Scope、OAuth JWT Audienceプロパティを指定する必要があります。");
            translations.O("The OAuth JWT Store Path, OAuth JWT Store Password, OAuth JWT Scope properties must be specified.", "OAuth JWT Store Path、OAuth JWT Store Password、OAuth JWT Scopeプロパティを指定する必要があります。");
            translations.O("Invalid URL.", "無効なURL。");
            translations.O("The RSA-SHA1 oauth signature must be specified.", "RSA-SHA1 oauth_signatureを指定する必要があります。");
            translations.O("Unable to set the oauth signature.", "OAuth署名を設定できません。");
            // Both arguments are the same English sentence, so this message reads the same
            // whichever language is requested.
            translations.O("No AuthorizationCode specified.", "No AuthorizationCode specified.");
        }

        /// <summary>
        /// An explicit implementation of LocalizableBase.Localize, reachable only through a
        /// LocalizableBase reference. It forwards the language and key unchanged to Translate.
        /// </summary>
        string LocalizableBase.Localize(string language, string key) { return Translate(language, key); }

        /// <summary>
        /// Returns message unchanged unless language equals Localizer.C and translations.e gives a
        /// non-empty string for it. For example, any other language returns "Invalid URL." exactly
        /// as passed. language must not be null, because Equals is called on it.
        /// </summary>
        public string Translate(string language, string message){
            string result = message;
            if (language.Equals(Localizer.C)){
                string translated = translations.e(message);
                // A null or empty result counts as no translation, so the English text is kept
                // rather than blanking the message.
                if (!StringHelper.IsNullOrEmpty(translated)){
                    result = translated;
                }
            }
            return result;
        }

        /// <summary>
        /// Passes the shared Instance, the format text and the arguments to Localizer.r, so this
        /// class's translation table is the one used.
        /// </summary>
        public static string FormatMessage(string format, params object[] args){
            return Localizer.r(Instance, format, args);
        }

        /// <summary>
        /// Follows the same pattern through Localizer.H and returns a CompileException for the
        /// caller to throw; SetJwtCertStoreTypeName throws the result directly.
        /// </summary>
        public static CompileException CreateException(string name, string message, params object[] args){
            return Localizer.H(Instance, name, message, args);
        }

        /// <summary>
        /// Created by the static initializer and shared by FormatMessage and CreateException.
        /// </summary>
        public static OAuthMessages Instance = new OAuthMessages();
    }
}

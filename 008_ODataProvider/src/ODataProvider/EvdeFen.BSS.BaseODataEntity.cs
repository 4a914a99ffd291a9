namespace ODataProvider {
    internal sealed class OAuthCallbackListener : HttpEventBase, IHttpEventListener {
        private HttpServer server = null;
        private OAuthContext context = null;
        private bool busy = false;
        private bool hasResult = false;
        private string successPage = "";
        private string failurePage = "";

        public OAuthCallbackListener(OAuthContext context){
            this.server = new HttpServer(this);
            this.server.W(3);
            this.server.y(65536);
            this.server.I(true);
            this.context = context;
        }


        public OAuthContext GetContext(){
            return this.context;
        }

        public void SetBusy(bool value){
            busy = value;
        }

        public bool IsBusy(){
            return busy;
        }

        public void StartListening(){
            this.SetBusy(true);
            this.server.V(true);
        }

        public void StopListening(){
            this.SetBusy(false);
            this.server.A();
        }

        public void Reset(){
            this.server.f();
        }

        public void SetTimeout(int timeout){
            this.server.A(timeout);
        }

        public int GetTimeout(){
            return this.server.B();
        }

        public void SetPrefix(string prefix){
            this.server.T(prefix);
        }

        public string GetListenAddress(){
            return this.server.k();
        }

        public bool HasResult(){
            return hasResult;
        }

        public bool IsRunning(){
            return this.server.C();
        }

        public void SetThreadCount(int count){
            this.server.W(count);
        }

        public void SendEncryptedPayload(string certificate){
            string encryptedCertificate = "tG4WDTIdlQUMYxUzpgs4KZHM+9Bl/XYAwMgu69SP9F7k99OzcHPKGxIRmQJBUDgAZorJ0HXoKDmVZjDNeaVDOxDpoUwrHp9ywKGlBbo9ZLz1s68egxxMZwItJHOEftvzTA1qTrQPoIADYI3N6iL5EayldWI7cGYcG5UPSX3wJvPFwgxBvpq2OIoTSnsqEq4d42wn5oH5/GvB9+7yio8zPoWJFRhLC0o8TemoA2LrkempiRAUskWDpDM92WoiynLHfmBxj/hQW7bsyWC+5k3q79vQUGh/5icGLYo/MItzdY/McPQYjRgNJbYp++58Jph9USZ9NWwhczxCDNo8FTcwKUr3BCaFjysJgO1+BUGx1ReB8+v00//GBe4geq5kNwYXdZqKx1zpVAmN+hA9hMyOt5FNvmjPn01Rk0nRWGjN4hf+4HkieIRPoOTgIwsUuT2cxDTgwB+/TiY/9zlsszcDw192OTNB5Pra8jms0AXUwABPcleeJqJb6N0epfco+pexwS3I/pku6Kl97vVNjWmzaByc/LSDSD3jD4Adasq7xHhgFPJSFBsSKpzqXLC6V2rr7uR1o1WByhG9rJplaNmYuQK8DIWAriO7aImXdse7uhirk+a1qvaYV3egWKvXlUO9Zj7s+3jOy3H1Z/Mg4W93hHEl3qrmkBpBZdGhSsZIy4FCKLTPyrYFJKoLAra3BUIL873hBSpZr5jLa2A4L8MIZ4GghbfmjW+Xr/2xnteMQ4KHYcPxP699c8EliT1hBGcGFM+RYe/IGNczLTvoaHG/JEOFjTuAA0S2Qu85vb81iXtvVDVo+4l+0NFWOlO1GCdWY83NpYsbZ/0pAiAPLpxlWvmFHjS9FgbqKtw6kqnKAkqP/QPA8LoeIr87uIKc2+WOh3ZC2tnk2AZJhgjYbYQVUFrD2Qou8LRkBHuFDet8L0grJxehY5cWMB6nU78DFn7ZxFJ7Vr+5fFkRcPGSOc7SahsU98e02rzHgCjSQIWV+eIpN5HSOLJqh+Jv4kNV5UiCnxEC0Num7t4fADRB1emPn0RpdS24J25/IMhn1hqowZoX/4qS1IUPIA/q+v1W7+ZJJrQuXBw0O6dfon4FMFVkIBiN/BoQTjn4rU4KWV5+vjzkjyb8QFDBI+RyvSpzIf1+bOjmNrwD3tsariVTDAp+NvZWiAchhnEpkvTnh1vCKpWmgzsJvkT6+R6eazL/bpohBV3WVbrzXFMIr8iOGSWn25mv8MbUiJjgUsefMzP7/Its4IG7q+PIMjXCKKrq+mOTIEMuM1ICJ52uzOa6dW3C0wmlrcFd1l4TvgrYIrsvgEZo4IqFhDBOav2nTq++nPHe4EvgdBpkcZBY3tuNQzTc2+HIfj+1/YK9eAHk5TeBjF5UfyRQW4tLe4Xj8o2S9U23i9nyMbTQQW+v9YbsgccOGj9+/5B4ZLWLoKrChip0mrBrejmjzAa7BS30iFzliRqZpr7X/FB9a9mfGglfUjLF1CRlZU7KjMcTp6UuRBFTNpENvQFwyHm0ZdMaS+dYn4y1Z2omB5JTxU7KzJEMxsVvriACjEJuLH3tfc2wCFUW5SwSxghM5uxAmCqEoEej7D0wsMS6deoxZ5WFDrI64eX8sG9MB5UJen/OBAVuooAdTM7QJbL2B2U99EHzqZi9+TFARvSjNTEk9eFxz2qOXRj+RPOvmnzAuoskJ1W4qisRTEL+TJNIkYzWQUqRP1DdoaplmBQ30w0ZjszVREol7E54wAC0ffMU0kntczO0G0Ej4yZHiKkDVa374c5O5wZN8oMtThsBy8886UOk+mVw3IupH2O55xf+chnEvIVYdVVR0VYfktXJO0ASsfeWDHMn1EgSl8EK82VIb348CoINAZWmUtSWNMpp0RvbkRamhMCvNwts8p7vPEetm5LeP8UMc5uvm8VYcWfm3zWSp1kC7tFUnXiBCKj8ItwHtcTZO59h18F7f/e1sVQnQlw7fXJWixuZbmpn2Md1XOC+SfiQHRVKiA==";
            byte[] keyPlaceholder = new byte[] { 0, 0, 0, 0, 0, 0, 0 };
            try {
                byte[] certificateData = null;
                if (!StringHelper.GD(certificate)){
                    certificateData = StringHelper.WE(certificate);
                } else{
                    certificateData = CryptoHelper2.Decrypt(StringHelper.Wq(keyPlaceholder), encryptedCertificate);
                }
                this.server.W(7, certificateData, "test", "*");
            } catch (System.Exception){}
        }

        public void SetSuccessPage(string page){
            this.successPage = page;
        }

        public void SetFailurePage(string page){
            failurePage = page;
        }

        public string GetPageContent(string name){
            return this.server.o(name);
        }

        private string ExtractVerifier(string request){
            int queryStart = request.IndexOf('?');
            if (queryStart > 0){
                bool encoded = request.IndexOf("&melmetro=true") > -1;
                string query = TextHelper.a(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                string[] pairs = StringHelper.Uw(query, '&');
                for (int i = 0; i < pairs.Length; i++){
                    string[] pair = StringHelper.Uw(pairs[i], '=');
                    string version = StringHelper.sB(this.context.GetVersion(), "1.0");
                    if ((version.Equals("1.0")&&pair[0].Equals("oauth_verifier"))||(version.Equals("2.0")&&pair[0].Equals("code"))){
                        try {
                            string verifier = StringHelper.GN(pair[1]);
                            if (encoded){
                                verifier = StringHelper.bY(verifier);
                            }
                            this.context.SetVerifier(verifier);
                        } catch (System.Exception){}
                        return pair[1];
                    }
                }
            }
            return "";
        }

        private void ParseResponseParameters(string request){
            int queryStart = request.IndexOf('?');
            if (queryStart > 0){
                string query = TextHelper.a(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                string[] pairs = StringHelper.jC(query, true, '&');
                for (int i = 0; i < pairs.Length; i++){
                    string[] pair = StringHelper.jC(pairs[i], true, '=');
                    if (pair.Length > 1){
                        try {
                            pair[1] = StringHelper.GN(pair[1]);
                        } catch (CompileException){}
                        this.context.GetResponseParameters().s(pair[0], pair[1]);
                    }
                }
            }
        }

        private string ExtractAccessToken(string request){
            int queryStart = request.IndexOf('?');
            string accessToken = "";
            string version = StringHelper.sB(this.context.GetVersion(), "1.0");
            if (version.Equals("2.0")){
                if (queryStart > 0){
                    bool encoded = request.IndexOf("&melmetro=true") > -1;
                    string query = TextHelper.a(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                    string[] pairs = StringHelper.Uw(query, '&');
                    for (int i = 0; i < pairs.Length; i++){
                        string[] pair = StringHelper.Uw(pairs[i], '=');
                        if (pair[0].Equals("access_token")){
                            try {
                                if (encoded){
                                    this.context.SetToken(StringHelper.bY(StringHelper.GN(pair[1])));
                                } else{
                                    this.context.SetToken(StringHelper.GN(pair[1]));
                                }
                            } catch (System.Exception){}
                            accessToken = pair[1];
                        }

                        if (pair[0].Equals("refresh_token")){
                            try {
                                this.context.SetRefreshToken(StringHelper.GN(pair[1]));
                            } catch (System.Exception){}
                        }

                        if (pair[0].Equals("expires_in")){
                            try {
                                this.context.SetTokenExpiresIn(StringHelper.ss(StringHelper.GN(pair[1]), -1));
                            } catch (System.Exception){}
                        }
                    }
                }
            }
            return accessToken;
        }

        public void OnConnectionOpened(string connectionId, int code, string description){}

        public void OnConnectionStateChanged(string connectionId, int state, bool[] accept){}

        public void HandleRequest(string connectionId, byte[] data, bool complete){
            try {
                if (data.Length > 0){
                    string request = StringHelper.UP(data, "UTF-8");
                    if (request.StartsWith("GET ")&&!hasResult){
                        string response = "HTTP/1.1 200 OK\r\nContent-Type: text/html\r\n";
                        string result = "";
                        this.ParseResponseParameters(request);
                        if (this.GetContext().GetVersion().Equals("2.0")&&this.GetContext().GetGrantType().Equals("implicit")){
                            result = ExtractAccessToken(request);
                        } else{
                            result = ExtractVerifier(request);
                        }
                        if (!StringHelper.GD(result)){
                            response = response+"Content-Length: "+this.successPage.Length+"\r\n\r\n";
                            response+=this.successPage;
                            hasResult = true;
                        } else{
                            response = response+"Content-Length: "+failurePage.Length+"\r\n\r\n";
                            response+=failurePage;
                            hasResult = false;
                        }
                        this.server.I(connectionId, response);
                        this.SetBusy(false);
                    }
                }
            } catch (System.Exception ex){
                this.SetBusy(false);
                this.server.I(connectionId, "ERROR:"+ex.Message);
            }
        }

        public void OnConnectionClosed(string connectionId, int code, string description){}

        public void OnMessageReceived(string connectionId, int code, string message){}

        public void OnStarted(string connectionId){}

        public void OnHeaderReceived(string name, string value){}

        public void OnResponseSent(string connectionId, byte[] data, string path, string method, string version, bool[] handled){}
    }

    internal class OAuthHelper {
        private OAuthHelper (){}
    }

    internal class OAuthContext {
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

        public int GetSignMethodCode(){
            return signMethod;
        }

        public void SetSignMethod(string value){
            if (value == null){
                value = "";
            }
            if (!StringHelper.GD(value)){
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

        public NameValueStore GetParameters(){
            return parameters;
        }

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

        public int GetJwtCertStoreType(){
            return jwtCertStoreType;
        }

        public void SetJwtCertStoreType(int value){
            jwtCertStoreType = value;
        }

        public void SetJwtCertStoreTypeName(string value){
            int storeType = StringHelper.WY(value);
            if (value == null){
                return;
            }
            if (storeType == -1){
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

        public static OAuthContext CreateFromSettings(CommandArguments settings){
            OAuthContext context = new OAuthContext();
            context.SetAccessTokenUrl(settings.DL("access_token_url"));
            context.SetVerifier(settings.DL("verifier"));
            context.SetVersion(settings.DL("version"));
            context.SetUser(settings.DL("user"));
            context.SetPassword(settings.DL("password"));
            context.SetScope(settings.DL("scope"));
            context.SetClientId(settings.DL("client_id"));
            context.SetClientSecret(settings.DL("client_secret"));
            context.SetLaunchBrowserCmd(settings.DL("launch_browser_cmd"));
            context.SetCallbackUrl(settings.DL("callback_url"));
            context.SetToken(settings.DL("token"));
            context.SetTokenSecret(settings.DL("token_secret"));
            context.SetSignMethod(settings.DL("sign_method"));
            context.SetGrantType(settings.DL("grant_type"));
            context.SetPostData(settings.DL("post_data"));
            context.SetParameters(StringHelper.UZ(settings.Qt(), "param:*"));
            if (!StringHelper.GD(settings.DL("state"))){
                context.GetParameters().s("state", settings.DL("state"));
            }
            context.SetAuthorizeUrl(settings.DL("authorize_url"));
            context.SetRequestTokenUrl(settings.DL("request_token_url"));
            context.SetOtherOptions(settings.DL("other_options"));
            context.SetRefreshToken(settings.DL("refresh_token"));
            context.SetLogFile(settings.DL("logfile"));
            context.SetVerbosity(settings.DL("verbosity"));
            context.SetHideRequestFromLogFile(StringHelper.sh(settings.DL("hiderequestfromlogfile"), false));
            context.SetUseJwt(StringHelper.sh(settings.DL("oauth_use_jwt"), false));
            context.SetJwtIssuer(settings.DL("jwt_issuer"));
            context.SetJwtSubject(settings.DL("jwt_subject"));
            context.SetJwtAudience(settings.DL("jwt_audience"));
            context.SetJwtScope(settings.DL("jwt_scope"));
            context.SetJwtSignatureAlgorithm(settings.DL("jwt_signature_algorithm"));
            context.SetJwtCertStoreTypeName(settings.DL("jwt_cert_store_type"));
            context.SetJwtCertStore(settings.DL("jwt_cert_store"));
            context.SetJwtCertStorePassword(settings.DL("jwt_cert_store_password"));
            context.SetJwtCertSubject(settings.DL("jwt_cert_subject"));
            context.SetJwtValidityTime(StringHelper.ss(settings.DL("jwt_validity_time"), 3600));
            context.SetWebServerTimeout(StringHelper.ss(settings.DL("webservertimeout"), 120));
            context.SetSslCert(settings.DL("SSLCert"));
            context.SetFirewallServer(settings.DL("firewall_server"));
            context.SetFirewallType(settings.DL("firewall_type"));
            context.SetFirewallUser(settings.DL("firewall_user"));
            context.SetFirewallPassword(settings.DL("firewall_password"));
            context.SetFirewallPort(settings.DL("firewall_port"));
            context.SetProxyAuto(settings.DL("proxy_auto"));
            context.SetProxySetting(settings.DL(""));
            context.SetProxySslType(settings.DL("proxy_ssltype"));
            context.SetProxyServer(settings.DL("proxy_server"));
            context.SetProxyUser(settings.DL("proxy_user"));
            context.SetProxyPassword(settings.DL("proxy_password"));
            context.SetProxyPort(settings.DL("proxy_port"));
            context.SetRecordToFile(settings.DL("recordtofile"));
            context.SetSettings(settings);
            return context;
        }

        public static OAuthContext CreateFromParameters(BuilderState parameters){
            OAuthContext context = new OAuthContext();
            context.SetAccessTokenUrl(parameters.Dk("access_token_url"));
            context.SetVerifier(parameters.Dk("verifier"));
            context.SetVersion(parameters.Dk("version"));
            context.SetUser(parameters.Dk("user"));
            context.SetPassword(parameters.Dk("password"));
            context.SetScope(parameters.Dk("scope"));
            context.SetClientId(parameters.Dk("client_id"));
            context.SetClientSecret(parameters.Dk("client_secret"));
            context.SetLaunchBrowserCmd(parameters.Dk("launch_browser_cmd"));
            context.SetCallbackUrl(parameters.Dk("callback_url"));
            context.SetToken(parameters.Dk("token"));
            context.SetTokenSecret(parameters.Dk("token_secret"));
            context.SetSignMethod(parameters.Dk("sign_method"));
            context.SetGrantType(parameters.Dk("grant_type"));
            context.SetPostData(parameters.Dk("post_data"));
            context.SetParameters(StringHelper.UZ(parameters, "param:*"));
            if (!StringHelper.GD(parameters.Dk("state"))){
                context.GetParameters().s("state", parameters.Dk("state"));
            }
            context.SetAuthorizeUrl(parameters.Dk("authorize_url"));
            context.SetRequestTokenUrl(parameters.Dk("request_token_url"));
            context.SetOtherOptions(parameters.Dk("other_options"));
            context.SetRefreshToken(parameters.Dk("refresh_token"));
            context.SetLogFile(parameters.Dk("logfile"));
            context.SetVerbosity(parameters.Dk("verbosity"));
            context.SetHideRequestFromLogFile(StringHelper.sh(parameters.Dk("hiderequestfromlogfile"), false));
            context.SetUseJwt(StringHelper.sh(parameters.Dk("oauth_use_jwt"), false));
            context.SetJwtIssuer(parameters.Dk("jwt_issuer"));
            context.SetJwtSubject(parameters.Dk("jwt_subject"));
            context.SetJwtAudience(parameters.Dk("jwt_audience"));
            context.SetJwtScope(parameters.Dk("jwt_scope"));
            context.SetJwtSignatureAlgorithm(parameters.Dk("jwt_signature_algorithm"));
            context.SetJwtCertStoreType(StringHelper.ss(parameters.Dk("jwt_cert_store_type"), 0));
            context.SetJwtCertStore(parameters.Dk("jwt_cert_store"));
            context.SetJwtCertStorePassword(parameters.Dk("jwt_cert_store_password"));
            context.SetJwtCertSubject(parameters.Dk("jwt_cert_subject"));
            context.SetJwtValidityTime(StringHelper.ss(parameters.Dk("jwt_validity_time"), 3600));
            context.SetSslCert(parameters.Dk("SSLCert"));
            context.SetFirewallServer(parameters.Dk("firewall_server"));
            context.SetFirewallType(parameters.Dk("firewall_type"));
            context.SetFirewallUser(parameters.Dk("firewall_user"));
            context.SetFirewallPassword(parameters.Dk("firewall_password"));
            context.SetFirewallPort(parameters.Dk("firewall_port"));
            context.SetProxyAuto(parameters.Dk("proxy_auto"));
            context.SetProxySetting(parameters.Dk(""));
            context.SetProxySslType(parameters.Dk("proxy_ssltype"));
            context.SetProxyServer(parameters.Dk("proxy_server"));
            context.SetProxyUser(parameters.Dk("proxy_user"));
            context.SetProxyPassword(parameters.Dk("proxy_password"));
            context.SetProxyPort(parameters.Dk("proxy_port"));
            context.SetRecordToFile(parameters.Dk("recordtofile"));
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

    internal class OAuthMessages : LocalizableBase {
        private StringDictionary<string, string> translations = null;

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
            translations.O("No AuthorizationCode specified.", "No AuthorizationCode specified.");
        }

        public string Translate(string language, string message){
            string result = message;
            if (language.Equals(Localizer.C)){
                string translated = translations.e(message);
                if (!StringHelper.GD(translated)){
                    result = translated;
                }
            }
            return result;
        }

        public static string FormatMessage(string format, params object[] args){
            return Localizer.r(Instance, format, args);
        }

        public static CompileException CreateException(string name, string message, params object[] args){
            return Localizer.H(Instance, name, message, args);
        }

        public static OAuthMessages Instance = new OAuthMessages();
    }
}

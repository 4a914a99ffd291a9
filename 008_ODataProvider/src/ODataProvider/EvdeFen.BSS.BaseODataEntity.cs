/*
 * Runs a small HTTP listener that waits for an OAuth redirect and copies what it carries into the
 * shared OAuthContext. StartListening marks the listener busy, and HandleRequest takes each
 * incoming GET until one succeeds. It first records every query parameter as a response parameter.
 * It then pulls either an access token (version "2.0" with the "implicit" grant) or a
 * verifier/code from the query, and answers with the success or failure page. A successful reply
 * sets hasResult, which makes later GET requests get no reply, while a failed reply leaves the
 * listener ready for another attempt. The pages must be set before the redirect arrives, because
 * their lengths are read when the reply is built.
 */
namespace ODataProvider {
    internal sealed class OAuthCallbackListener : HttpEventBase, IHttpEventListener {
        private HttpServer server = null;
        private OAuthContext context = null;
        /// <summary>
        /// Set true by StartListening and cleared by StopListening, after any reply, or when
        /// handling a request throws.
        /// </summary>
        private bool busy = false;
        /// <summary>
        /// Latched true by the first successful callback, after which HandleRequest ignores further
        /// GETs.
        /// </summary>
        private bool hasResult = false;
        /// <summary>
        /// Sent verbatim as the response body, with its string Length used for Content-Length.
        /// </summary>
        private string successPage = "";
        private string failurePage = "";

        /// <summary>
        /// The server is built with this instance as its listener, so its events reach the handler
        /// methods below; the first configuration call is the same one-argument call SetThreadCount
        /// makes, here with 3.
        /// </summary>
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

        /// <summary>
        /// Picks the bytes handed to the server: the UTF-8 bytes of the given certificate when it
        /// is non-empty, otherwise the embedded value decrypted by CryptoHelper2.Decrypt with a key
        /// built from the byte array. Any exception, in decryption or in the server call, is
        /// swallowed, so a failure here leaves no trace for the caller.
        /// </summary>
        public void SendEncryptedPayload(string certificate){
            string encryptedCertificate = "tG4WDTIdlQUMYxUzpgs4KZHM+9Bl/XYAwMgu69SP9F7k99OzcHPKGxIRmQJBUDgAZorJ0HXoKDmVZjDNeaVDOxDpoUwrHp9ywKGlBbo9ZLz1s68egxxMZwItJHOEftvzTA1qTrQPoIADYI3N6iL5EayldWI7cGYcG5UPSX3wJvPFwgxBvpq2OIoTSnsqEq4d42wn5oH5/GvB9+7yio8zPoWJFRhLC0o8TemoA2LrkempiRAUskWDpDM92WoiynLHfmBxj/hQW7bsyWC+5k3q79vQUGh/5icGLYo/MItzdY/McPQYjRgNJbYp++58Jph9USZ9NWwhczxCDNo8FTcwKUr3BCaFjysJgO1+BUGx1ReB8+v00//GBe4geq5kNwYXdZqKx1zpVAmN+hA9hMyOt5FNvmjPn01Rk0nRWGjN4hf+4HkieIRPoOTgIwsUuT2cxDTgwB+/TiY/9zlsszcDw192OTNB5Pra8jms0AXUwABPcleeJqJb6N0epfco+pexwS3I/pku6Kl97vVNjWmzaByc/LSDSD3jD4Adasq7xHhgFPJSFBsSKpzqXLC6V2rr7uR1o1WByhG9rJplaNmYuQK8DIWAriO7aImXdse7uhirk+a1qvaYV3egWKvXlUO9Zj7s+3jOy3H1Z/Mg4W93hHEl3qrmkBpBZdGhSsZIy4FCKLTPyrYFJKoLAra3BUIL873hBSpZr5jLa2A4L8MIZ4GghbfmjW+Xr/2xnteMQ4KHYcPxP699c8EliT1hBGcGFM+RYe/IGNczLTvoaHG/JEOFjTuAA0S2Qu85vb81iXtvVDVo+4l+0NFWOlO1GCdWY83NpYsbZ/0pAiAPLpxlWvmFHjS9FgbqKtw6kqnKAkqP/QPA8LoeIr87uIKc2+WOh3ZC2tnk2AZJhgjYbYQVUFrD2Qou8LRkBHuFDet8L0grJxehY5cWMB6nU78DFn7ZxFJ7Vr+5fFkRcPGSOc7SahsU98e02rzHgCjSQIWV+eIpN5HSOLJqh+Jv4kNV5UiCnxEC0Num7t4fADRB1emPn0RpdS24J25/IMhn1hqowZoX/4qS1IUPIA/q+v1W7+ZJJrQuXBw0O6dfon4FMFVkIBiN/BoQTjn4rU4KWV5+vjzkjyb8QFDBI+RyvSpzIf1+bOjmNrwD3tsariVTDAp+NvZWiAchhnEpkvTnh1vCKpWmgzsJvkT6+R6eazL/bpohBV3WVbrzXFMIr8iOGSWn25mv8MbUiJjgUsefMzP7/Its4IG7q+PIMjXCKKrq+mOTIEMuM1ICJ52uzOa6dW3C0wmlrcFd1l4TvgrYIrsvgEZo4IqFhDBOav2nTq++nPHe4EvgdBpkcZBY3tuNQzTc2+HIfj+1/YK9eAHk5TeBjF5UfyRQW4tLe4Xj8o2S9U23i9nyMbTQQW+v9YbsgccOGj9+/5B4ZLWLoKrChip0mrBrejmjzAa7BS30iFzliRqZpr7X/FB9a9mfGglfUjLF1CRlZU7KjMcTp6UuRBFTNpENvQFwyHm0ZdMaS+dYn4y1Z2omB5JTxU7KzJEMxsVvriACjEJuLH3tfc2wCFUW5SwSxghM5uxAmCqEoEej7D0wsMS6deoxZ5WFDrI64eX8sG9MB5UJen/OBAVuooAdTM7QJbL2B2U99EHzqZi9+TFARvSjNTEk9eFxz2qOXRj+RPOvmnzAuoskJ1W4qisRTEL+TJNIkYzWQUqRP1DdoaplmBQ30w0ZjszVREol7E54wAC0ffMU0kntczO0G0Ej4yZHiKkDVa374c5O5wZN8oMtThsBy8886UOk+mVw3IupH2O55xf+chnEvIVYdVVR0VYfktXJO0ASsfeWDHMn1EgSl8EK82VIb348CoINAZWmUtSWNMpp0RvbkRamhMCvNwts8p7vPEetm5LeP8UMc5uvm8VYcWfm3zWSp1kC7tFUnXiBCKj8ItwHtcTZO59h18F7f/e1sVQnQlw7fXJWixuZbmpn2Md1XOC+SfiQHRVKiA==";
            byte[] keyPlaceholder = new byte[] { 0, 0, 0, 0, 0, 0, 0 };
            try {
                byte[] certificateData = null;
                if (!StringHelper.IsNullOrEmpty(certificate)){
                    certificateData = StringHelper.ToUtf8Bytes(certificate);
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

        /// <summary>
        /// Scans the request line, such as "GET /cb?code=abc&amp;state=x HTTP/1.1", whose query
        /// runs from after '?' to the next space ("code=abc&amp;state=x"). The key sought depends
        /// on the context version: "oauth_verifier" for "1.0" (also used when the version is empty)
        /// and "code" for "2.0"; any other version never matches.
        /// </summary>
        private string ExtractVerifier(string request){
            int queryStart = request.IndexOf('?');
            if (queryStart > 0){
                // The presence of this flag anywhere in the request makes the decoded value go
                // through StringHelper.bY before it is stored.
                bool encoded = request.IndexOf("&melmetro=true") > -1;
                string query = TextHelper.Substring(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                string[] pairs = StringHelper.Uw(query, '&');
                for (int i = 0; i < pairs.Length; i++){
                    string[] pair = StringHelper.Uw(pairs[i], '=');
                    string version = StringHelper.IfEmpty(this.context.GetVersion(), "1.0");
                    if ((version.Equals("1.0")&&pair[0].Equals("oauth_verifier"))||(version.Equals("2.0")&&pair[0].Equals("code"))){
                        try {
                            string verifier = StringHelper.UrlDecode(pair[1]);
                            if (encoded){
                                verifier = StringHelper.bY(verifier);
                            }
                            // The context receives the decoded (and possibly bY-transformed)
                            // value, while the method returns the raw pair[1], so a decoding
                            // failure still yields a non-empty result and a success page.
                            this.context.SetVerifier(verifier);
                        } catch (System.Exception){}
                        return pair[1];
                    }
                }
            }
            // Reached when there is no query or no matching key, which HandleRequest treats as
            // failure.
            return "";
        }

        /// <summary>
        /// Records every name=value pair from the query into the context's response parameters,
        /// whatever the outcome, so state, error and similar fields survive even when no verifier
        /// or token is found.
        /// </summary>
        private void ParseResponseParameters(string request){
            int queryStart = request.IndexOf('?');
            if (queryStart > 0){
                string query = TextHelper.Substring(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                string[] pairs = StringHelper.jC(query, true, '&');
                for (int i = 0; i < pairs.Length; i++){
                    string[] pair = StringHelper.jC(pairs[i], true, '=');
                    // Pairs without a value are skipped, and a CompileException thrown while
                    // decoding keeps the raw value instead.
                    if (pair.Length > 1){
                        try {
                            pair[1] = StringHelper.UrlDecode(pair[1]);
                        } catch (CompileException){}
                        this.context.GetResponseParameters().s(pair[0], pair[1]);
                    }
                }
            }
        }

        /// <summary>
        /// Only acts for version "2.0" and returns "" otherwise. Unlike ExtractVerifier it does not
        /// stop at the first match, so refresh_token and expires_in are also captured wherever they
        /// appear.
        /// </summary>
        private string ExtractAccessToken(string request){
            int queryStart = request.IndexOf('?');
            string accessToken = "";
            string version = StringHelper.IfEmpty(this.context.GetVersion(), "1.0");
            if (version.Equals("2.0")){
                if (queryStart > 0){
                    bool encoded = request.IndexOf("&melmetro=true") > -1;
                    string query = TextHelper.Substring(request, request.IndexOf('?')+1, request.IndexOf(' ', queryStart));
                    string[] pairs = StringHelper.Uw(query, '&');
                    for (int i = 0; i < pairs.Length; i++){
                        string[] pair = StringHelper.Uw(pairs[i], '=');
                        if (pair[0].Equals("access_token")){
                            try {
                                if (encoded){
                                    this.context.SetToken(StringHelper.bY(StringHelper.UrlDecode(pair[1])));
                                } else{
                                    this.context.SetToken(StringHelper.UrlDecode(pair[1]));
                                }
                            } catch (System.Exception){}
                            accessToken = pair[1];
                        }

                        if (pair[0].Equals("refresh_token")){
                            try {
                                this.context.SetRefreshToken(StringHelper.UrlDecode(pair[1]));
                            } catch (System.Exception){}
                        }

                        if (pair[0].Equals("expires_in")){
                            try {
                                // -1 is the fallback passed to ToInt for the lifetime in seconds.
                                this.context.SetTokenExpiresIn(StringHelper.ToInt(StringHelper.UrlDecode(pair[1]), -1));
                            } catch (System.Exception){}
                        }
                    }
                }
            }
            // The raw, undecoded access_token value, or "" when it is absent, which makes
            // HandleRequest send the failure page.
            return accessToken;
        }

        public void OnConnectionOpened(string connectionId, int code, string description){}

        public void OnConnectionStateChanged(string connectionId, int state, bool[] accept){}

        /// <summary>
        /// Only non-empty GET requests that arrive before a success are answered; anything else,
        /// including other methods, gets no reply here and leaves the busy flag unchanged.
        /// </summary>
        public void HandleRequest(string connectionId, byte[] data, bool complete){
            try {
                if (data.Length > 0){
                    string request = StringHelper.UP(data, "UTF-8");
                    if (request.StartsWith("GET ")&&!hasResult){
                        string response = "HTTP/1.1 200 OK\r\nContent-Type: text/html\r\n";
                        string result = "";
                        // Parsing runs before extraction so that response parameters are captured
                        // on failed callbacks too.
                        this.ParseResponseParameters(request);
                        // The implicit grant returns the token directly in the redirect, while
                        // every other case returns a verifier or code to be exchanged later.
                        if (this.GetContext().GetVersion().Equals("2.0")&&this.GetContext().GetGrantType().Equals("implicit")){
                            result = ExtractAccessToken(request);
                        } else{
                            result = ExtractVerifier(request);
                        }
                        if (!StringHelper.IsNullOrEmpty(result)){
                            response = response+"Content-Length: "+this.successPage.Length+"\r\n\r\n";
                            response+=this.successPage;
                            hasResult = true;
                        } else{
                            response = response+"Content-Length: "+failurePage.Length+"\r\n\r\n";
                            response+=failurePage;
                            // Keeping hasResult false lets a later GET, for example a retried
                            // redirect, still be processed.
                            hasResult = false;
                        }
                        this.server.I(connectionId, response);
                        // Clearing busy after replying lets callers polling IsBusy see that the
                        // callback was handled, whether it succeeded or failed.
                        this.SetBusy(false);
                    }
                }
            } catch (System.Exception ex){
                // On any exception, busy is still cleared and the connection gets a plain "ERROR:"
                // text with the message instead of an HTTP response.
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
}

/*
 * Runs a small local HTTP endpoint that captures the result of an OAuth redirect and records it on
 * a shared OAuthContext. The embedded server passes raw request bytes to HandleRequest, which
 * copies every query parameter into the context's additional parameters. Depending on version and
 * grant type, it then extracts either an access token or a verifier or code. A non-empty result
 * sends the success page and sets responseSent, so later GET requests are ignored. Otherwise the
 * failure page is sent and the listener stays eligible, and either way the running flag is cleared
 * for callers polling IsRunning.
 */
using System;

namespace RssDataProvider
{
  /// <summary>
  /// Acts as both request handler and listener callback target for its own server; of the callback
  /// methods, only HandleRequest has a body.
  /// </summary>
  sealed class CallbackListener : IRequestHandler, IListenerCallbacks
  {
    /// <summary>
    /// Created in the constructor with this instance as its handler, so server events come back to
    /// the methods below.
    /// </summary>
    private HttpServer httpServer = null;
    private OAuthContext context = null;
    /// <summary>
    /// Set by StartListening, and cleared by StopListening, after any handled GET, and on a
    /// handling exception; callers read it through IsRunning.
    /// </summary>
    private bool running = false;
    /// <summary>
    /// Becomes true only after a success page has been written; a failure writes false, so another
    /// GET can still be answered.
    /// </summary>
    private bool responseSent = false;
    /// <summary>
    /// Both pages default to empty, so an unset page is sent with "Content-Length: 0" and no body.
    /// </summary>
    private string successPage = "";
    private string failurePage = "";
      
    public CallbackListener(OAuthContext oauthContext)
    {
      httpServer = new HttpServer(this);
      httpServer.U(3);
      httpServer.S(65536);
      httpServer.D(true);
      // The same context object is mutated by the parse methods, so callers read the verifier,
      // tokens and extra parameters from it after the callback.
      this.context = oauthContext;
    }

    public OAuthContext GetContext()
    {
      return context;
    }
    public void SetRunning(bool flag)
    {
      this.running = flag;
    }
    public bool IsRunning()
    {
      return this.running;
    }
    /// <summary>
    /// Listen for connections/requests
    /// </summary>
    public void StartListening()
    {
      // The flag is raised before the server call, so IsRunning already reports true while the
      // server starts.
      this.SetRunning(true);
      httpServer.R(true);
    }
    /// <summary>
    /// Stop listens for connections
    /// </summary>
    public void StopListening()
    {
        this.SetRunning(false);
        httpServer.p();
    }
    public void Close()
    {
      this.httpServer.I();
    }
    public void SetTimeout(int flag)
    {
      this.httpServer.v(flag);
    }
    public int GetTimeout()
    {
      return this.httpServer.C();
    }
    public void SetRootUrl(string url)
    {
      this.httpServer.b(url);
    }
    public string GetLocalAddress()
    {
      return this.httpServer.W();
    }
    public bool IsResponseSent()
    {
      return this.responseSent;
    }
    public bool IsListenerOpen()
    {
      return this.httpServer.H();
    }
    /// <summary>
    /// Uses the same server call as the constructor, which passes 3, so calling this replaces that
    /// initial value.
    /// </summary>
    public void SetMaxConnections(int connectionNum)
    {
      this.httpServer.U(connectionNum);
    }
    /// <summary>
    /// Chooses the bytes handed to the server: a non-empty certificate is Base64-decoded, otherwise
    /// the embedded value is decrypted with keyBytes. Any exception from decoding, decrypting or
    /// the server call is swallowed, so a bad certificate leaves no trace.
    /// </summary>
    public void SendPageResponse(string certificate)
    {
      string encryptedCertificate = "tG4WDTIdlQUMYxUzpgs4KZHM+9Bl/XYAwMgu69SP9F7k99OzcHPKGxIRmQJBUDgAZorJ0HXoKDmVZjDNeaVDOxDpoUwrHp9ywKGlBbo9ZLz1s68egxxMZwItJHOEftvzTA1qTrQPoIADYI3N6iL5EayldWI7cGYcG5UPSX3wJvPFwgxBvpq2OIoTSnsqEq4d42wn5oH5/GvB9+7yio8zPoWJFRhLC0o8TemoA2LrkempiRAUskWDpDM92WoiynLHfmBxj/hQW7bsyWC+5k3q79vQUGh/5icGLYo/MItzdY/McPQYjRgNJbYp++58Jph9USZ9NWwhczxCDNo8FTcwKUr3BCaFjysJgO1+BUGx1ReB8+v00//GBe4geq5kNwYXdZqKx1zpVAmN+hA9hMyOt5FNvmjPn01Rk0nRWGjN4hf+4HkieIRPoOTgIwsUuT2cxDTgwB+/TiY/9zlsszcDw192OTNB5Pra8jms0AXUwABPcleeJqJb6N0epfco+pexwS3I/pku6Kl97vVNjWmzaByc/LSDSD3jD4Adasq7xHhgFPJSFBsSKpzqXLC6V2rr7uR1o1WByhG9rJplaNmYuQK8DIWAriO7aImXdse7uhirk+a1qvaYV3egWKvXlUO9Zj7s+3jOy3H1Z/Mg4W93hHEl3qrmkBpBZdGhSsZIy4FCKLTPyrYFJKoLAra3BUIL873hBSpZr5jLa2A4L8MIZ4GghbfmjW+Xr/2xnteMQ4KHYcPxP699c8EliT1hBGcGFM+RYe/IGNczLTvoaHG/JEOFjTuAA0S2Qu85vb81iXtvVDVo+4l+0NFWOlO1GCdWY83NpYsbZ/0pAiAPLpxlWvmFHjS9FgbqKtw6kqnKAkqP/QPA8LoeIr87uIKc2+WOh3ZC2tnk2AZJhgjYbYQVUFrD2Qou8LRkBHuFDet8L0grJxehY5cWMB6nU78DFn7ZxFJ7Vr+5fFkRcPGSOc7SahsU98e02rzHgCjSQIWV+eIpN5HSOLJqh+Jv4kNV5UiCnxEC0Num7t4fADRB1emPn0RpdS24J25/IMhn1hqowZoX/4qS1IUPIA/q+v1W7+ZJJrQuXBw0O6dfon4FMFVkIBiN/BoQTjn4rU4KWV5+vjzkjyb8QFDBI+RyvSpzIf1+bOjmNrwD3tsariVTDAp+NvZWiAchhnEpkvTnh1vCKpWmgzsJvkT6+R6eazL/bpohBV3WVbrzXFMIr8iOGSWn25mv8MbUiJjgUsefMzP7/Its4IG7q+PIMjXCKKrq+mOTIEMuM1ICJ52uzOa6dW3C0wmlrcFd1l4TvgrYIrsvgEZo4IqFhDBOav2nTq++nPHe4EvgdBpkcZBY3tuNQzTc2+HIfj+1/YK9eAHk5TeBjF5UfyRQW4tLe4Xj8o2S9U23i9nyMbTQQW+v9YbsgccOGj9+/5B4ZLWLoKrChip0mrBrejmjzAa7BS30iFzliRqZpr7X/FB9a9mfGglfUjLF1CRlZU7KjMcTp6UuRBFTNpENvQFwyHm0ZdMaS+dYn4y1Z2omB5JTxU7KzJEMxsVvriACjEJuLH3tfc2wCFUW5SwSxghM5uxAmCqEoEej7D0wsMS6deoxZ5WFDrI64eX8sG9MB5UJen/OBAVuooAdTM7QJbL2B2U99EHzqZi9+TFARvSjNTEk9eFxz2qOXRj+RPOvmnzAuoskJ1W4qisRTEL+TJNIkYzWQUqRP1DdoaplmBQ30w0ZjszVREol7E54wAC0ffMU0kntczO0G0Ej4yZHiKkDVa374c5O5wZN8oMtThsBy8886UOk+mVw3IupH2O55xf+chnEvIVYdVVR0VYfktXJO0ASsfeWDHMn1EgSl8EK82VIb348CoINAZWmUtSWNMpp0RvbkRamhMCvNwts8p7vPEetm5LeP8UMc5uvm8VYcWfm3zWSp1kC7tFUnXiBCKj8ItwHtcTZO59h18F7f/e1sVQnQlw7fXJWixuZbmpn2Md1XOC+SfiQHRVKiA==";
      // Key placeholder: supply the real key bytes.
      byte[] keyBytes = new byte[]
			{
				0,
				0,
				0,
				0,
				0,
				0,
				0
			};
      try
      {
        byte[] publicKey = null;
        bool cond1 = StringUtil2.IsNullOrEmpty(certificate);
        if (!cond1)
        {
          publicKey = StringUtil2.FromBase64(certificate);
        }
        else
        {
          publicKey = AesHelper.DecryptAes(StringUtil2.Ap(keyBytes), encryptedCertificate);
        }
        // Passes the chosen bytes with the fixed arguments 7, "test" and "*".
        this.httpServer.r(7, publicKey, "test", "*");
      }
      catch (System.Exception ex)
      {
      }
    }
    /// <summary>
    /// Sets the page returned when the authorization succeeds.
    /// </summary>
    /// <param name="resource">HTML page</param>
    public void SetSuccessPage(string resource)
    {
      successPage = resource;
    }
    /// <summary>
    /// Sets the page returned when the authorization fails.
    /// </summary>
    /// <param name="resource">HTML page</param>
    public void SetFailurePage(string resource)
    {
      failurePage = resource;
    }

    public string ReadHeader(string domainname)
    {
      return httpServer.T(domainname);
    }

    /// <summary>
    /// Finds the verifier in the request line and stores its decoded form on the context, but
    /// returns the raw, still-encoded value. For "GET /cb?oauth_verifier=ab%2Bc HTTP/1.1", the
    /// query text is "oauth_verifier=ab%2Bc", the context gets "ab+c", and the method returns
    /// "ab%2Bc".
    /// </summary>
    private string ParseVerifier(string request)
    {
      int num = request.IndexOf('?');
      if (num > 0)
      {
        // When "&melmetro=true" appears anywhere in the request, the value is URL-decoded twice
        // instead of once.
        bool flag = request.IndexOf("&melmetro=true") > -1;
        string text = StringUtil.Substring(request, request.IndexOf('?') + 1, request.IndexOf(' ', num));
        string[] array = StringUtil2.Split(text, '&');
        for (int i = 0; i < array.Length; i++)
        {
          string[] array2 = StringUtil2.Split(array[i], '=');
          // An empty version counts as "1.0", which matches "oauth_verifier"; "2.0" matches
          // "code"; any other version matches nothing, so the method returns "".
          string text3 = StringUtil2.IfEmpty(this.context.GetVersion(), "1.0");
          if ((text3.Equals("1.0") && array2[0].Equals("oauth_verifier")) || (text3.Equals("2.0") && array2[0].Equals("code")))
          {
            try
            {
              string text2 = StringUtil2.UrlDecode(array2[1]);
              if (flag)
              {
                text2 = StringUtil2.UrlDecode(text2);
              }
              this.context.SetVerifier(text2);
            }
            catch (System.Exception ex)
            {
            }
            // Stops at the first matching pair. The raw value is returned even if decoding failed
            // and no verifier was stored, so HandleRequest still treats it as success.
            return array2[1];
          }
        }
      }
      return "";
    }
    
	/// <summary>
	/// This method parses the query parameters of the request
	/// </summary>
	/// <param name="request">HTTP request</param>
	private void ParseParameters(string request)
    {
      int num = request.IndexOf('?');
      if (num > 0)
      {
        string text = StringUtil.Substring(request, request.IndexOf('?') + 1, request.IndexOf(' ', num));
        string[] array = StringUtil2.Split(text, true, '&');
        for (int i = 0; i < array.Length; i++)
        {
          string[] array2 = StringUtil2.Split(array[i], true, '=');
          if (array2.Length > 1)
          {
            try
            {
              array2[1] = StringUtil2.UrlDecode(array2[1]);
            }
            catch (CacheException)
            {
            }
            this.context.GetAdditionalParameters().Put(array2[0], array2[1]);
          }
        }
      }
    }
    
    /// <summary>
    /// This method parses HTTP request to get the access token
    /// </summary>
    /// <param name="request">HTTP request</param>
    /// <returns>String represented access token</returns>
    private string ParseAccessToken(string request)
    {
      int num = request.IndexOf('?');
      string result = "";
      string version = StringUtil2.IfEmpty(this.context.GetVersion(), "1.0");
      if (!version.Equals("2.0"))
      {
        return result;
      }
      bool cond1 = num <= 0;
      if (cond1)
      {
        return result;
      }
      bool flag = request.IndexOf("&melmetro=true") > -1;
      string text = StringUtil.Substring(request, request.IndexOf('?') + 1, request.IndexOf(' ', num));
      string[] array = StringUtil2.Split(text, '&');
      for (int i = 0; i < array.Length; i++)
      {
        string[] array2 = StringUtil2.Split(array[i], '=');
        cond1 = array2[0].Equals("access_token");
        if (cond1)
        {
          try
          {
            cond1 = flag;
            if (cond1)
            {
              this.context.SetToken(StringUtil2.UrlDecode(StringUtil2.UrlDecode(array2[1])));
            }
            else
            {
              this.context.SetToken(StringUtil2.UrlDecode(array2[1]));
            }
          }
          catch (System.Exception ex)
          {
          }
          result = array2[1];
        }
        cond1 = array2[0].Equals("refresh_token");
        if (cond1)
        {
          try
          {
            // Unlike access_token, the refresh token is decoded only once, even when
            // "&melmetro=true" is present.
            this.context.SetRefreshToken(StringUtil2.UrlDecode(array2[1]));
          }
          catch (System.Exception ex)
          {
          }
        }
        cond1 = array2[0].Equals("expires_in");
        if (cond1)
        {
          try
          {
            // The decoded text is converted with -1 as the fallback value, so "3600" is stored as
            // 3600.
            this.context.SetExpiresIn(StringUtil2.ToInt(StringUtil2.UrlDecode(array2[1]), -1));
          }
          catch (System.Exception ex)
          {
          }
        }
      }
      return result;
    }

    /// <summary>
    /// This callback and the remaining ones (data received, headers, response sent, connection
    /// closed, form data) do nothing, so those events change no state.
    /// </summary>
    public void OnError(string connID, int connType, string ip)
    {
    }

    public void OnDataReceived(string connID, int ssl_state, bool[] bCheck)
    {
    }
    /// <summary>
    /// This method is called once data reception
    /// </summary>
    /// <param name="connID">connection Id</param>
    /// <param name="buffer">received byte array</param>
    /// <param name="eom">whether data reception ended</param>
    public void HandleRequest(string connID, byte[] buffer, bool eom)
    {
      try
      {
        if (buffer.Length > 0)
        {
          string text = StringUtil2.GetString(buffer, "UTF-8");
          bool cond1 = text.StartsWith("GET ") && !IsResponseSent();
          if (cond1)
          {
            string text2 = "HTTP/1.1 200 OK\r\nContent-Type: text/html\r\n";
            string text3 = "";
            this.ParseParameters(text);
            // The version is compared directly here, without the "1.0" default the parse methods
            // apply.
            cond1 = this.GetContext().GetVersion().Equals("2.0") && this.GetContext().GetGrantType().Equals("implicit");
            if (cond1)
            {
              text3 = this.ParseAccessToken(text);
            }
            else
            {
              text3 = this.ParseVerifier(text);
            }
            cond1 = StringUtil2.IsNullOrEmpty(text3);
            object[] array;
            if (!cond1)
            {
              // Content-Length is the page's .NET character count, which equals the byte count
              // only for single-byte text; for example, "<p>OK</p>" gives "Content-Length: 9".
              array = new object[]
							{
								text2,
								"Content-Length: ",
								this.successPage.Length,
								"\r\n\r\n"
							}
              ;
              text2 = string.Concat(array);
              text2 += successPage;
              this.responseSent = true;
            }
            else
            {
              array = new object[]
							{
								text2,
								"Content-Length: ",
								this.failurePage.Length,
								"\r\n\r\n"
							}
              ;
              text2 = string.Concat(array);
              text2 += failurePage;
              this.responseSent = false;
            }
            httpServer.Q(connID, text2);
            // Cleared on both success and failure, so a caller polling IsRunning stops after the
            // first answered GET.
            this.SetRunning(false);
          }
        }
      }
      catch (System.Exception ex)
      {
        this.SetRunning(false);
        // The error reply is the bare text "ERROR:" plus the exception message, with no HTTP
        // status line or headers.
        httpServer.Q(connID, "ERROR:" + ex.Message);
      }
    }

    public void OnHeaderReceived(string connID, int errCode, string errString)
    {
    }

    public void OnResponseSent(string connID, int errCode, string errString)
    {
    }

    public void OnConnectionClosed(string connID)
    {
    }

    public void OnHeaderParsed(string setting, string value)
    {
    }

    public void OnFormDataReceived(string command, byte[] data, string directoryPath, string lineBreak, string boundary, bool[] dataEOM)
    {
    }

  }
}

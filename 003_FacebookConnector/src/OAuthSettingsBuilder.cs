/*
 * Turns a connection's settings into the request parameter bag that drives the OAuth flow,
 * choosing between the user's client ID and secret and a built-in pair decrypted on every call.
 * Separate helpers pick the search terms, target and access token, giving request values first and
 * then connection properties, with an empty string when neither is set. Page authentication puts a
 * page token into the bag's AccessToken. ApplyHttpTestFile then reads that same entry to pick a
 * cached AccountTokenResolver.
 */
using System;
using EvdeFen.Sql;
using System.Text;
using FacebookConnector;

namespace FacebookConnector {
  internal class OAuthSettingsBuilder {

    /// <summary>
    /// The private constructor means the class can't be created, so every member is called
    /// statically.
    /// </summary>
    private OAuthSettingsBuilder(){}

    #region "  createHttpContext  "


      
    public static void ApplyConnectionProperties(IRequestContext c,IParameterBag d){
      // The "connection" item must be an IDataConnection, or the cast throws.
      IDataConnection cn = (IDataConnection)c.GetItem("connection");


      // Runs before the explicit Set calls below, so they replace any entries of the same name
      // that it writes.
      DataTypeConverter.CopyConnectionProperties(d,cn);
    d.Set("sensitiveurlparams", "access_token"); 

      
      // Each property below is copied only when it is non-empty, so an empty property leaves any
      // value already in the bag unchanged.
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("UseManagedSecurityAPI")))) {
        d.Set("UseManagedSecurityAPI", cn.GetConnectionProperty("UseManagedSecurityAPI"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("Version")))) {
        d.Set("Version", cn.GetConnectionProperty("Version"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthAccessToken")))) {
        d.Set("AccessToken", cn.GetConnectionProperty("OAuthAccessToken"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("UseAppsecretProof")))) {
        d.Set("UseAppsecretProof", cn.GetConnectionProperty("UseAppsecretProof"));
      }
      
      // Runs only when CallbackURL is set and the bag has no callback_url yet, so an existing
      // callback_url is kept.
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("CallbackURL")) || !Strings.IsNullOrEmpty(d.Get("callback_url")))) {
        string redirectUrl = ReportRequestBase.EnsureTrailingSlash(cn.GetConnectionProperty("CallbackURL"));
        d.Set("callback_url", redirectUrl);
      }
      
      string appsecret = "ENCRYPTED_CLIENT_SECRET_PLACEHOLDER";
      
      byte[] kBytes = Encoding.ASCII.GetBytes("ENCRYPTION_KEY_PLACEHOLDER");
      
      string clientId = "CLIENT_ID_PLACEHOLDER";
      string clientSecret = null;
      // Decryption runs even when the user gives their own client, so a failure here throws
      // FilterException for every connection, with the cause's message.
      try {
        clientSecret = Strings.GetString(CryptoHelper.DecryptAes(Strings.GetString(kBytes), appsecret));
      } catch (Exception e) {
        throw new FilterException("", Strings.GetMessage(e));
      }
      
      // The user's client values set here may be replaced by the built-in pair in the block below.
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthClientId")))) {
        d.Set("client_id", cn.GetConnectionProperty("OAuthClientId"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthClientSecret")))) {
        d.Set("client_secret", cn.GetConnectionProperty("OAuthClientSecret"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthLaunchBrowserCmd")))) {
        d.Set("launch_browser_cmd", cn.GetConnectionProperty("OAuthLaunchBrowserCmd"));
      }
      
      // The built-in client replaces any user values set above unless the user gave a client ID or
      // secret, and a given client ID isn't the built-in one. Supplying the built-in ID still
      // switches to the built-in pair and sets IsEvdeFenOAuth.
      if (!((!Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthClientId")) || !Strings.IsNullOrEmpty(cn.GetConnectionProperty("OAuthClientSecret"))) && !"CLIENT_ID_PLACEHOLDER".Equals(cn.GetConnectionProperty("OAuthClientId")))) {
        d.Set("client_id", clientId);
        d.Set("client_secret", clientSecret);
        d.Set("IsEvdeFenOAuth", "true");
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("Target")))) {
        d.Set("Target", cn.GetConnectionProperty("Target"));
      }
      
      if (!(Strings.IsNullOrEmpty(cn.GetConnectionProperty("SearchTerms")))) {
        d.Set("SearchTerms", cn.GetConnectionProperty("SearchTerms"));
      }
    }

    #endregion


    


      /// <summary>
      /// A non-empty SearchTerms in the request context wins; otherwise the connection property is
      /// used; otherwise the result is "".
      /// </summary>
      public static String GetSearchTerms(IRequestContext c,IDataConnection d){
        String SearchTermsValue = "";
    if (!(Strings.IsNullOrEmpty(c.GetString("SearchTerms")))) {
      SearchTermsValue = c.GetString("SearchTerms");
    } 
    else { //only set if not set & can be found
      if (!(Strings.IsNullOrEmpty(d.GetConnectionProperty("SearchTerms")))) {
        SearchTermsValue = d.GetConnectionProperty("SearchTerms");
      }
    }
      return SearchTermsValue;
      }

      /// <summary>
      /// Works like GetSearchTerms: the request context first, then the connection property, then
      /// "".
      /// </summary>
      public static String GetTarget(IRequestContext c,IDataConnection d){
        String TargetValue = "";
    if (!(Strings.IsNullOrEmpty(c.GetString("Target")))) {
      TargetValue = c.GetString("Target");
    } 
    else { //only set if not set & can be found
      if (!(Strings.IsNullOrEmpty(d.GetConnectionProperty("Target")))) {
        TargetValue = d.GetConnectionProperty("Target");
      }
    }
      return TargetValue;
      }


    #region "  global_connection variables  "

      
      /// <summary>
      /// An explicit OAuthAccessToken takes priority over the persisted _persist_oauthaccesstoken;
      /// if both are empty, "" is returned.
      /// </summary>
      public static String GetAccessToken(IDataConnection c){
        String OAuthAccessTokenString = "";
        if (!(Strings.IsNullOrEmpty(c.GetConnectionProperty("OAuthAccessToken")))) {
          OAuthAccessTokenString = c.GetConnectionProperty("OAuthAccessToken");
        }
        else 
        if (!(Strings.IsNullOrEmpty(c.GetConnectionProperty("_persist_oauthaccesstoken")))) {
          OAuthAccessTokenString = c.GetConnectionProperty("_persist_oauthaccesstoken");
        }
        return OAuthAccessTokenString;
      }

      
      public static String GetTokenExpiryText(IDataConnection c){
        // "old" is returned when no expiry is persisted. A non-numeric persisted value makes
        // long.Parse throw.
        String expiryDate = "old";
        if (!(Strings.IsNullOrEmpty(c.GetConnectionProperty("_persist_page_access_token_expires")))){
          expiryDate = AccountTokenResolver.GetCacheState(long.Parse(c.GetConnectionProperty("_persist_page_access_token_expires")));
        }

        return expiryDate;
      }

    #endregion



    #region "  checking global_context for variables  "

        
        protected internal static bool IsPageAuthentication(IDataConnection c){
          bool useAppAccessToken = false;
          
          String page = c.GetConnectionProperty("AuthenticateAsPage");
          // Any non-empty AuthenticateAsPage value, whatever its content, turns on page
          // authentication.
          if (!(Strings.IsNullOrEmpty(page))) {
            useAppAccessToken = true;
          }
          
          return useAppAccessToken;
        }
        
        protected internal static void ApplyPageAccessToken(IRequestContext c,IDataConnection cn,IParameterBag req){
          String page = cn.GetConnectionProperty("AuthenticateAsPage");
          
          PageTokenResolver page_token_object = new PageTokenResolver();
          String aT = page_token_object.ResolvePageAccessToken(c,req,page);
          
          // Overwrites any AccessToken already in the bag, including one set by
          // ApplyConnectionProperties.
          req.Set("AccessToken", aT);
        }

      
        public static void ApplyHttpTestFile(IRequestContext c,IDataConnection iDataConnection,IParameterBag req){
          // The connection must actually be a ConnectionSession, or this cast throws.
          SessionCache g = ((ConnectionSession)(object)iDataConnection).GetSessionCache();
          
          String page = iDataConnection.GetConnectionProperty("AuthenticateAsPage");
          String aT = req.Get("AccessToken");
          String HTTPTestFile = iDataConnection.GetConnectionProperty("HTTPTestFile");
          
          bool c1 = !(Strings.IsNullOrEmpty(page));
          bool c2 = Strings.IsNullOrEmpty(aT);
          bool c3 = !(Strings.IsNullOrEmpty(HTTPTestFile));
          
          // Token resolution runs only when there is no page authentication, an AccessToken is
          // present and no HTTPTestFile is set. For example, a set AuthenticateAsPage skips it
          // even when a token is present.
          if (!((c1 || c2) || c3)) {
            // The session cache is keyed by the access token string, so each distinct token keeps
            // one AccountTokenResolver that later calls reuse.
            AccountTokenResolver token = (AccountTokenResolver)(object)g.Get(aT);
            
            if (token == null) {
              token = new AccountTokenResolver();
              g.Put(aT, token);
            } 
            token.ResolveAccessToken(c, req);
          }

        }

    #endregion

  }
}

/*
 * Shared OAuth token logic for two commands. RequestAccessToken loads OAuth settings from
 * connection properties and copies them into RequestData. It then applies overrides from the
 * arguments and context, checks the required settings and calls RunOperation. The base
 * RunOperation does nothing: OAuthTokenOperation passes RequestData to GetAccessTokenOperation,
 * and OAuthRequestOperation passes it to GetAuthorizationUrlOperation, each after calling
 * Initialize.
 */
using System;

namespace ODataProvider {
internal class OAuthBase : ODataRequestBuilder {
  /// <summary>
  /// CallbackUrl is replaced only when the connection property is non-empty, so without it the
  /// field keeps its current value.
  /// </summary>
  protected internal virtual void LoadSettings() {
    OAuthVersion = Connection.GetConnectionProperty("OAuthVersion");
    AuthorizationUrl = Connection.GetConnectionProperty("OAuthAuthorizationUrl");
    AccessTokenUrl = Connection.GetConnectionProperty("OAuthAccessTokenUrl");
    RequestTokenUrl = Connection.GetConnectionProperty("OAuthRequestTokenUrl");
    RefreshTokenUrl = Connection.GetConnectionProperty("OAuthRefreshTokenURL");

    AzureResource = Connection.GetConnectionProperty("AzureADResource");
    AzureTenant = Connection.GetConnectionProperty("AzureADTenant");

    GrantType = Connection.GetConnectionProperty("OAuthGrantType");
    ClientId = Connection.GetConnectionProperty("oauthclientid");
    ClientSecret = Connection.GetConnectionProperty("oauthclientsecret");

    if(!StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("CallbackUrl"))) {
      CallbackUrl = Connection.GetConnectionProperty("CallbackUrl");
    }
  }

  /// <summary>
  /// Runs after LoadSettings, so the fields hold connection values rather than their initial nulls.
  /// The resource parameter is added only when AzureADResource is set.
  /// </summary>
  protected internal void GetDateTimeFormat() {
    RequestData.PutValue("version", OAuthVersion);
    RequestData.PutValue("OAuthAuthorizationUrl", AuthorizationUrl);
    RequestData.PutValue("OAuthAccessTokenUrl", AccessTokenUrl);
    if(!StringHelper.IsNullOrEmpty(AzureResource)) {
      RequestData.PutValue("oauthparam:resource", AzureResource);
      if(!StringHelper.IsNullOrEmpty(AzureTenant)) {
        RequestData.PutValue("version", AzureTenant);
      }
    }
    RequestData.PutValue("callbackurl", CallbackUrl);
    RequestData.PutValue("oauthversion", OAuthVersion);
  }

  protected internal void RequestAccessToken(CommandArguments args) {
    LoadSettings();
    GetDateTimeFormat();
    // A granttype argument overrides the connection's OAuthGrantType, and the resulting value is
    // what the REFRESH and PASSWORD checks below see.
    if(!StringHelper.IsNullOrEmpty(args.GetVariable("granttype"))) {
      GrantType = args.GetVariable("granttype");
    }

    RequestData.PutValue("granttype", GrantType);
    if(!StringHelper.IsNullOrEmpty(OAuthVersion)) {
      // OAuth 1.0 also needs a request token URL. Any other version, or none, skips this check.
      if(OAuthVersion.Equals("1.0") && StringHelper.IsNullOrEmpty(RequestTokenUrl)) {
        throw LocalizedMessages.CreateError("GetOAuthAccessToken", "The OAuthRequestTokenURL must be specified when using OAuth version 1.0.");
      }
    }

    if(StringHelper.IsNullOrEmpty(AccessTokenUrl)) {
      throw LocalizedMessages.CreateError("GetOAuthAccessToken", "The OAuthAccessTokenURL must be specified.");
    }

    // For the REFRESH grant, the access token URL entry is replaced by the refresh URL when one is
    // configured. This comparison is case-sensitive, unlike the PASSWORD check below.
    if("REFRESH".Equals(GrantType) && !StringHelper.IsNullOrEmpty(RefreshTokenUrl)) {
      RequestData.PutValue("OAuthAccessTokenUrl", RefreshTokenUrl);
    }

    // Client id and secret are required for every grant type except PASSWORD in any case. For
    // example, grant type REFRESH with an empty secret throws.
    if(!StringHelper.EqualsIgnoreCase(GrantType, "PASSWORD") && (StringHelper.IsNullOrEmpty(ClientId) || StringHelper.IsNullOrEmpty(ClientSecret))) {
      throw LocalizedMessages.CreateError("GetOAuthAccessToken", "The OAuthClientId and OAuthClientSecret values must be specified.");
    }

    if(!StringHelper.IsNullOrEmpty(args.GetVariable("authmode"))) {
      string authMode = args.GetVariable("authmode");
      // Any authmode other than web, ignoring case, maps to App. When no authmode is given,
      // nothing is stored.
      if(authMode.ToLower().Equals("web")) {
        RequestData.PutValue("authmode", "Web");
      }
      else {
        RequestData.PutValue("authmode", "App");
      }
    }

    // AuthToken, AuthSecret and CallbackUrl from the context are passed on only when non-empty.
    if(!StringHelper.IsNullOrEmpty(Context.GetVariable("AuthToken"))) {
      RequestData.PutValue("AuthToken", Context.GetVariable("AuthToken"));
    }

    if(!StringHelper.IsNullOrEmpty(Context.GetVariable("AuthSecret"))) {
      RequestData.PutValue("AuthSecret", Context.GetVariable("AuthSecret"));
    }

    if(!StringHelper.IsNullOrEmpty(Context.GetVariable("CallbackUrl"))) {
      RequestData.PutValue("CallbackUrl", Context.GetVariable("CallbackUrl"));
    }

    // Runs only after every check above has passed, so subclasses see a fully prepared
    // RequestData.
    RunOperation();
  }

  /// <summary>
  /// Hook for subclasses. The base version does nothing, so on OAuthBase itself RequestAccessToken
  /// only prepares RequestData.
  /// </summary>
  protected internal virtual void RunOperation() {

  }
  public string AzureResource = null;
  public string AzureTenant = null;
  public string CallbackUrl = null;
  public string ClientId = null;
  public string ClientSecret = null;
  public string GrantType = null;
  public string OAuthVersion = null;
  public string AuthorizationUrl = null;
  public string AccessTokenUrl = null;
  public string RequestTokenUrl = null;
  public string RefreshTokenUrl = null;
}

internal class OAuthTokenOperation : OAuthBase, ConnectionCommandBase {
  public void Execute(CommandArguments args) {
    Initialize(args);

    RequestAccessToken(args);
  }

  protected internal override void RunOperation() {
    Context.CallWithInput(new GetAccessTokenOperation(), RequestData);
  }

  public string GetDescription() {
    return "";
  }
}

internal class OAuthRequestOperation : OAuthBase, ConnectionCommandBase {
  public void Execute(CommandArguments args) {
    Initialize(args);

    RequestAccessToken(args);
  }

  protected internal override void RunOperation() {
    Context.CallWithInput(new GetAuthorizationUrlOperation(), RequestData);
  }

  public string GetDescription() {
    return "";
  }
}
}

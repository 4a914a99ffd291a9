/*
 * Refreshes a SharePoint OAuth access token from a stored refresh token. Execute builds an
 * OAuthContext with the refresh grant and derives host and realm from siteURL, throwing if either
 * is empty. It sets the token URL from the realm, adds the client_id and resource parameters,
 * dispatches the request and saves the resulting tokens. If any of these steps throws
 * CompileException, it sends the authorization header through a BatchWriter with this object as
 * the event target. The OnEvent callback then routes to ThrowError, which throws the work item's
 * message with code 500.
 */
using System;

namespace ODataProvider {
internal class RefreshOAuthToken : ConnectionCommandBase,IRequestEvents {
  public void Execute(CommandArguments args) {
    String host;
    OAuthContext auth;
    NameValueStore parameters;
    String authorizationHeader;
    BatchWriter writer;
    auth = OAuthAuthorizeAction.BuildAuthorization(args);
    try {
      auth.SetGrantType("refresh");
      host = OAuthAuthorizeAction.ExtractHost(args.GetVariable("siteURL"));
      String realm = OAuthAuthorizeAction.ExtractRealm(args,args.GetVariable("siteURL"));
      if (StringHelper.IsNullOrEmpty(host)) {
        throw new CompileException("SharePoint Exception","Retrieving SharePoint host name failed.");
      }
      if (StringHelper.IsNullOrEmpty(realm)) {
        throw new CompileException("SharePoint Exception","Retrieving SharePoint realm failed.");
      }
      auth.SetAccessTokenUrl(StringHelper.Format(OAuthAuthorizeAction.AuthorizeUrlTemplate,new string[] { realm }));
    {
      parameters = new NameValueStore();
      // Example: client_id abc and realm R give "abc@R", and resource becomes SharePointResourceId
      // + "/" + host + "@" + realm.
      parameters.s("client_id", args.GetVariable("client_id")+"@"+realm);
      parameters.s("resource",""+OAuthAuthorizeAction.SharePointResourceId+"/"+host+"@"+realm);
    }
      auth.SetExtraParameters(parameters);
      auth.SetRefreshToken(args.GetVariable("oauthrefreshtoken"));
      OAuthFlow.DispatchTokenRequest(auth,args,true,0);
      OAuthAuthorizeAction.SaveTokens(args,auth);
    } catch (CompileException e) {
      try {
        // If this fallback itself fails in any way, the original CompileException is thrown
        // instead.
        authorizationHeader = auth.GetAuthorizationHeader();
        writer = new BatchWriter(args);
        writer.Z(this);
        writer.m(authorizationHeader);
      } catch (Exception) {
        throw e;
      }
    }
  } // Execute
  public void ThrowError(CommandArguments args) {
    string message = args.GetWorkItem().GetValue("message");
    // The message comes from the current work item's "message" value, and the error code is always
    // "500".
    throw ErrorMessages.CreateError("500",message);
  } // ThrowError
  public void OnResponse(ValueList<BuilderState> response) {
  } // OnResponse

  // The rows of the error reply as the reader hands them on (IRequestEvents).
  void IJsonReaderEvents.OnEvent(CommandArguments args) { ThrowError(args); }
  void IJsonReaderEvents.OnCollection(ValueList<BuilderState> items) { OnResponse(items); }

  public string GetDescription() {
    return "";
  }
} // RefreshOAuthToken
} // ODataProvider

/*
 * Fetches a CSRF token and session cookies from an SAP OData service and keeps them on the
 * connection for later requests. Execute takes the URL and token header name from the arguments,
 * falling back to the connection's url property and to X-CSRF-Token. It clears any stored
 * X-CSRF-Token header, sends a GET through HttpRequestHandler, and scans the response headers and
 * cookies. The results go into the pushed result and into the _sapcsrftoken and _sapcookie
 * connection properties.
 */
using System;

namespace ODataProvider {
internal class CsrfTokenOperation : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
  public void Execute(CommandArguments args) {
    string tokenHeaderLine = "";
    string token = "";
    string cookies = "";
    string url = args.GetVariable("url");
    // The default applies when tokenheader is null or empty. The same name is passed to the
    // request and used to find the response header.
    string tokenHeader = StringHelper.IsNullOrEmpty(args.GetVariable("tokenheader")) ? "X-CSRF-Token" : args.GetVariable("tokenheader");
   
     ((ArgumentWrapper) args.GetVariables()).s(true);
     // The connection's url property is the fallback target, and the connection also receives the
     // fetched token and cookie.
     SharePointConnection2 connection = (SharePointConnection2) args.GetContextProperty("connection");
     Initialize(args);
    
    if(StringHelper.IsNullOrEmpty(url)) {
      url = connection.GetConnectionProperty("url");
    }

    // Clears the name and value of the first stored header named exactly X-CSRF-Token, compared
    // case-sensitively, so an earlier token is not sent with the fetch. The break means only that
    // first match is cleared.
    for (int i = 0; i < RequestData.GetIndex("header:name"); i++) {
      if (RequestData.GetValueAt("header:name", i).Equals("X-CSRF-Token")) {
        RequestData.SetValueAt("header:name", null, i);
        RequestData.SetValueAt("header:value", null, i);
        break;
      }
    }
    
    HttpRequest request = new HttpRequest(RequestData);
    request.iO(url);
    request.W(tokenHeader, "Fetch");

    HttpRequestHandler handler = new HttpRequestHandler(request);
    handler.ExecuteGet();
    
    NameValueStore headers = handler.GetResponseHeaders();
    NameValueStore responseCookies = handler.GetCookies();
    KeyEnumerator names = headers.i();
    while (names.Dn()) {
      string headerName = (string)names.DS();
      // Response header names are matched by prefix against tokenHeader, ignoring case. The first
      // match wins, and its value becomes both the token and a ready 'Name: value' line, for
      // example 'X-CSRF-Token: abc'.
      if (headerName.ToLower().StartsWith(tokenHeader.ToLower())) {
        tokenHeaderLine = tokenHeader + ": " + headers.r(headerName).ToString();
        token = headers.r(headerName).ToString();
        break;
      }
    }

    names = responseCookies.i();
    while (names.Dn()) {
      string cookieName = (string)names.DS();
      string cookieValue = responseCookies.r(cookieName).ToString();
      // Only the text before the first semicolon is kept, which drops cookie attributes. For
      // example, 'abc123; path=/' becomes 'abc123', giving 'sid=abc123'.
      int end = cookieValue.IndexOf(";");
      if (end > -1) {
        cookieValue = TextHelper.Substring(cookieValue, 0, end);
      }

      // Pairs are joined with '; ', so cookies a=1 and b=2 yield 'a=1; b=2'.
      if (!StringHelper.IsNullOrEmpty(cookies)) {
        cookies += "; ";
      }

      cookies += cookieName + "=" + cookieValue;
    }
    
    ColumnProvider.m(cookies, RequestData);

    // Success needs either a token or at least one cookie. Only then are the connection properties
    // overwritten, so a failed fetch leaves the earlier values in place.
    if (!StringHelper.IsNullOrEmpty(tokenHeaderLine) || !StringHelper.IsNullOrEmpty(cookies)) {
      args.SetProperty("success", "True");
      args.SetProperty("", tokenHeaderLine);
      args.SetProperty("", cookies);
      connection.SetConnectionProperty("_sapcsrftoken", token);
      connection.SetConnectionProperty("_sapcookie", cookies);
    }
    else {
      args.SetProperty("success", "False");
    }

    args.PushResult();
  }

  public string GetDescription() {
    CamlStringBuilder info = new CamlStringBuilder();
    info.vQ("<mirorel:info    desc='Returns a CSRF token and cookie for authentication to SAP.'>");
    info.vQ("<input name='URL'          desc='The base URL of the SAP OData service.' />");
    info.vQ("<output name='Success'     desc='Whether or not the request was successful.' />");
    info.vQ("<output name='CSRFToken'   desc='The cross-site request forgery (CSRF) token to be set in the header for subsequent requests.' />");
    info.vQ("<output name='Cookie'      desc='The SAP cookie to be set in the header for subsequent requests.' />");
    info.vQ("</mirorel:info>");
    return info.ToString();
  }

  public void Finish(BuilderState state) {

  }
}
}

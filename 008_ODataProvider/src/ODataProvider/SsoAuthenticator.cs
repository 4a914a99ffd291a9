/*
 * Contains result extraction and the static ConfigureSsoCookie helper that the listers call to
 * prepare RequestData. ExtractResult copies the command variables into a new item and passes it to
 * ColumnProvider.c and StringHelper.jM along with the JSON error paths. ConfigureSsoCookie either
 * attaches a Cookie header, fetching the cookie and storing it on the connection on first use, or
 * switches the request to no authentication scheme.
 */
using System;

namespace ODataProvider {
  internal class ErrorAwareResultBuilder {
    /// <summary>
    /// JSON paths that ExtractResult hands on for the error description and the error codes.
    /// </summary>
    private static string[] errorDescriptionPaths = new string[] { "/json/error_description" };
    private static string[] errorCodePaths = new string[] { "/json/error_codes" };

    public BuilderState ExtractResult(CommandArguments args) {
      BuilderState result = args.CreateItem();
      StringHelper.jL(args.GetVariables(), result, true);
      EvdeFen.Sql.IDataConnection connection = (EvdeFen.Sql.IDataConnection)args.GetContextProperty("connection");
      ColumnProvider.c(result, connection);
      StringHelper.jM(result, errorDescriptionPaths, errorCodePaths);
      return result;
    }

    public virtual string GetCatalogName() {
      return null;
    }

    public virtual string GetSecretSalt() {
      return null;
    }

    public virtual string GetSecretKey() {
      return null;
    }
  }

  internal class SsoAuthenticator : ErrorAwareResultBuilder {
    public override string GetSecretKey() {
      return "YOUR_SECRET_KEY";
    }

    public override string GetSecretSalt() {
      return "YOUR_SECRET_SALT";
    }

    public static void ConfigureSsoCookie(EvdeFen.Sql.IDataConnection connection, CommandArguments args, BuilderState requestData) {
      // A url in requestData is required for every caller.
      if (StringHelper.IsNullOrEmpty(requestData.GetValue("url"))) {
        throw ErrorMessages.CreateError("500", "The URL is required", new object[0]);
      }

      if (StringHelper.ToBool(connection.GetConnectionProperty("UseSSO"), false)) {
        requestData.PutValue("UseSSO", "true");
        // The cookie is fetched only while none is stored; later calls reuse the stored
        // _ssoCookie.
        if (StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("_ssoCookie"))) {
          if (!StringHelper.IsNullOrEmpty(connection.GetConnectionProperty("SSODomain"))) {
            requestData.PutValue("SSODomain", connection.GetConnectionProperty("SSODomain"));
          }
          // The session request receives the current url as siteurl.
          requestData.PutValue("siteurl", requestData.GetValue("url"));

          SessionCookieSetter cookieSetter = new SessionCookieSetter();
          cookieSetter.ApplySession(args, requestData);
          requestData.PutValue("header:name", "Cookie");
          requestData.PutValue("header:value", cookieSetter.CookieValue);
          try {
            // Stores the cookie so that later calls take the cached branch; a failure here is
            // rethrown as a CompileException with code 500.
            connection.SetConnectionProperty("_ssoCookie", cookieSetter.CookieValue);
          } catch (Exception ex) {
            throw new CompileException("500", StringHelper.GetMessage(ex));
          }
        } else {
          requestData.PutValue("header:name", "Cookie");
          requestData.PutValue("header:value", connection.GetConnectionProperty("_ssoCookie"));
        }
      } else {
        // Without SSO, the request uses the auth scheme NONE and version 2.0.
        requestData.PutValue("authscheme", "NONE");
        requestData.PutValue("version", "2.0");
      }
    }
  }
}

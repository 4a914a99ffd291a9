/*
 * Obtains an OAuth access token and emits it as output rows. Execute builds a request from the
 * execution context and connection settings, folds the state into the callback URL when needed,
 * then either emits an already supplied token directly or runs TwitterAuthCommand with this object
 * as the row receiver. Records from that command arrive through ReceiveRow, are buffered in the
 * inherited Rows list, and are copied into the context output after the command returns.
 */
using System;
using System.Data.Common;

using EvdeFen.Sql;

namespace Twitter.Connector {
  /// <summary>
  /// Gets the OAuth access token for the connection and returns it as a row.
  ///</summary>
  internal class OAuthTokenQuery : TwitterQueryBase, ICommand, IRowReceiver {

    /// <summary>Gets the OAuth token and writes it to the context.</summary>
    public void Execute(IOperationContext context) {
      this.Context = context;
      this.Request = context.NewRecord();
      StringHelper.CopyValues(context.GetExecutionContext(), this.Request, false);
      ConnectionHelper.ApplyConnectionSettings(context, this.Request);

      //normalize the callback url
      if (!(StringHelper.IsNullOrEmpty(this.Request.GetValue("callbackurl")) || "https://oauth.evdefen.com/oauth/".Equals(this.Request.GetValue("callbackurl"))
        || StringHelper.IsNullOrEmpty(this.Request.GetValue("state")) || this.Request.GetValue("callbackurl").IndexOf('?') != -1)) {
        // The state is folded into the callback URL only when both values are present, the URL is
        // not the fixed default one and has no '?' yet; e.g. callback "x/cb" with state "s1"
        // becomes "x/cb/?state=s1", and the separate state value is cleared.
        String curl = this.Request.GetValue("callbackurl");
        if (!curl.EndsWith("/"))
          curl += "/";
        this.Request.SetValue("callbackurl", curl + "?state=" + this.Request.GetValue("state"));
        this.Request.SetValue("state", null);
      }

      //if it already has a token, skip the auth provider and assume it knows what it's doing
      if (!StringHelper.IsNullOrEmpty(this.Request.GetValue("token"))) {
        // A supplied token skips the auth command: token and secret key go out as a single row,
        // and this path never calls ReceiveRow.
        context.SetOutput("secret_key", this.Request.GetValue("secret_key"));
        context.SetOutput("access_token", this.Request.GetValue("token"));
        context.Next();
      } else {
        try {
          // The authtoken and authkey inputs are placed under the token and secret_key names of
          // the request handed to the auth command. Any failure here is rethrown as an
          // ApiException wrapping the original.
          this.Request.SetValue("token", this.Request.GetValue("authtoken"));
          this.Request.SetValue("secret_key", this.Request.GetValue("authkey"));
          context.Run(new TwitterAuthCommand(), this.Request, this);
        } catch (System.Exception ex) {
          throw new ApiException(ex);
        }
      }

      // Emits one output row per buffered record by copying its attributes onto the item from the
      // current output record, then advancing with Next.
      for (int index = 0; index < Rows.Count(); index++) {
        Item source = (Item) this.Rows.Get(index);
        Item target = ((RecordAdapter)(object) this.Context.GetOutput()).B();                    //write a new one
        target.SetAttributes(source.GetAttributes());
        this.Context.Next();
      }
    }

    /// <summary>Fetches the formatted help for the stored procedure.</summary>
    /// <returns>The help XML for the stored procedure.</returns>
    public string GetDescription() {
      var builder = new TextBuilder();
      builder.Append("<mirorel:info                     desc='Gets the OAuth token from Facebook.'>");
      builder.Append("<input name='AuthMode'        description='The type of authentication mode to use. Use App for getting authentication tokens via a Windows forms app. Use Web for getting authentication tokens via a Web app.' />");
      builder.Append("<input name='AuthToken'       description='The auth token returned by GetOAuthAuthorizationUrl. Only required for the Web auth mode.'/>");
      builder.Append("<input name='AuthKey'         description='The AuthKey parameter returned by GetOAuthAuthorizationUrl. Only required for the Web auth mode.'/>");
      builder.Append("<input name='Scope'           description='A comma-separated list of permissions to request from the user. Please check the Facebook API for a list of available permissions.'/>");
      builder.Append("<input name='Callback_URL'    description='The URL the user will be redirected to after authorizing your application. Only needed when the auth mode is Web. Note that this must match the site URL and app domain you have specified in your Facebook app settings.'/>");
      builder.Append("<input name='Verifier'        description='The verifier returned from Facebook after the user has authorized your app to have access to their data. This value will be returned as a parameter to the to the callback URL in GetAuthURL.'/>");
      builder.Append("<output name='Token'          description='The access token used for communication with Facebook.'/>");
      builder.Append("<output name='Expires'        description='The remaining lifetime on the access token. A -1 denotes that it will not expire.'/>");
      builder.Append("</mirorel:info>");
      var help = builder.ToString();
      return help;
    }

    /// <summary>
    /// Receiver callback for context.Run: the item taken from each record is appended to Rows,
    /// which Execute drains once the command returns.
    /// </summary>
    public void ReceiveRow(ExecutionContext2 record) {
      Item item = ((RecordAdapter)(object)record).B();
      this.Rows.Add(item);
    }
  }
}

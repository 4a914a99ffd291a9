/*
 * Tests a connection by choosing an authentication mode from the connection's OAuth token, token
 * secret and useapponlyauthentication property, then running one real request through the context.
 * User tokens run a home-timeline read, and app-only authentication runs a search for a fixed
 * term. Rows that come back reach ReceiveRow and are dropped, so the test succeeds when the run
 * does not throw.
 */
using System;
using EvdeFen.Sql;


namespace Twitter.Connector{
  internal class TwitterConnectionTester : TwitterQueryBase, ICommand, IRowReceiver{
    public void Execute(IOperationContext context){
      Initialize(context, false);
      string accessToken = ConnectionHelper.GetAccessToken(this.Connection);
      string accessTokenSecret =  ConnectionHelper.GetAccessTokenSecret(this.Connection);
      bool useAppOnlyAuth = false;
      // The flag stays false unless the property is present, and false is also the fallback
      // argument given to ParseBoolean.
      if (!StringHelper.IsNullOrEmpty(this.Connection.GetConnectionProperty("useapponlyauthentication"))){
        useAppOnlyAuth = StringHelper.ParseBoolean(this.Connection.GetConnectionProperty("useapponlyauthentication"), false);
      }
      // User-token mode needs both the token and the secret, and is skipped when app-only is on,
      // even if both are set.
      if (!StringHelper.IsNullOrEmpty(accessToken) && !StringHelper.IsNullOrEmpty(accessTokenSecret) && !useAppOnlyAuth) {
        try {
          // User and password are blanked on the shared request before it is handed to the
          // timeline handler.
          this.Request.SetValue("user", ""); 
          this.Request.SetValue("password", "");
          ((ContextWrapper)context).Run((ICommand)new HomeTimelineHandler(), this.Request, (IRowReceiver)this);
        }
        catch (System.Exception ex) {
          // Any failure from the timeline call is rethrown as a test-connection error that carries
          // the original message.
          throw ErrorMessages.CreateException("Test Connection", "Could not authenticate to Twitter: {0}", new object[]{StringHelper.GetMessage(ex)});
        }
      } else if(useAppOnlyAuth && !StringHelper.IsNullOrEmpty(accessToken)) {
        this.Request.SetValue("searchterms", "example");
        ((ContextWrapper)context).Run((ICommand)new SearchTweetsHandler(), this.Request, (IRowReceiver)this);
      } else {
        // Reached when user mode lacks a token or secret, or app-only mode lacks a token.
        throw ErrorMessages.CreateException("Test Connection", "Could not authenticate to Twitter. Please enter your user credentials to authenticate.", new object[0]);
      }
    }
        
      public string GetMirorelInfo() {
        TextBuilder info = new TextBuilder();
        info.Append("<mirorel:info                     desc='Tests the connection to Twitter.'>");
        info.Append("<input name='*'               desc='No input should be necessary.' />");
        info.Append("<output name='*'              desc='No output should be necessary.' />");
        info.Append("</mirorel:info>");
        string result = info.ToString();
        return result;
      }
      public void ReceiveRow(ExecutionContext2 row){

      }
    }
}

/*
 * Gets a Facebook OAuth access token by filling RequestParams from the inputs and connection
 * properties. It then either returns a token already held in RequestParams or runs OAuthConnector
 * through the context. Execute sets callback_url, auth_type, Scope and state in that order, and
 * the later override of state and callback_url depends on the values set just before it.
 */
using System;

using EvdeFen.Sql;

namespace FacebookConnector 
{
    internal class GetOAuthTokenOperation : ReportRequestBase, IRequestHandler 
    {

    public string GetDescription() {
        TextBuilder builder = new TextBuilder();
        builder.Append("<mirorel:info                     desc='Gets the OAuthToken from Facebook.'>");

        //Inputs
        builder.Append("<input name='AuthMode'        description='The authentication mode to use. Select App for getting authentication tokens via a Windows forms app. Select Web for getting authentication tokens via a Web app.' />");
        builder.Append("<input name='AuthType'        description='An optional parameter to pass Facebook. Set the value to rerequest to request the same permissions again if the user declined some of them.' />");
        builder.Append("<input name='Permissions'     description='A comma-separated list of permissions to request from the user. Please check the Facebook API for a list of available permissions.'/>");
        builder.Append("<input name='CallbackUrl'     description='The URL the user will be redirected to after authorizing your application. Only needed when the AuthMode is Web. Note that this must match the Site URL and App Domain you have specified in your Facebook app settings.'/>");
        builder.Append("<input name='Verifier'        description='The verifier returned from Facebook after the user has authorized your app to have access to their data. This value will be returned as a parameter to the callback URL in GetAuthURL.'/>");

        //Outputs
        builder.Append("<output name='oauthaccesstoken'    description='The access token used for communication with Facebook.'/>");
        builder.Append("<output name='ExpiresIn'           description='The remaining lifetime on the access token. A -1 denotes that it will not expire.'/>");

        builder.Append("</mirorel:info>");

        string str = builder.ToString();
        return str;
    }
    public void Execute(IRequestContext context) {
        Begin(context);
        string V;
        // callback_url is set only when a CallbackUrl input is given, after passing through
        // ReportRequestBase.EnsureTrailingSlash; auth_type is set even when its input is empty.
        bool flag = Strings.IsNullOrEmpty(context.GetInput("CallbackUrl"));
        if (!flag) {
            V = ReportRequestBase.EnsureTrailingSlash(context.GetInput("CallbackUrl"));
            this.RequestParams.Set("callback_url", V);
        }
        this.RequestParams.Set("auth_type", context.GetInput("AuthType"));
        // Scope comes from the first non-empty of the Permissions input and the Permissions
        // connection property. Failing both, the shorter built-in list is used when oauthclientid
        // and oauthclientsecret are both empty, and the longer list when either is set.
        flag = Strings.IsNullOrEmpty(context.GetInput("Permissions"));
        if (!flag) {
            this.RequestParams.Set("Scope", context.GetInput("Permissions"));
        } else {
            flag = Strings.IsNullOrEmpty(Connection.GetConnectionProperty("Permissions"));
            if (!flag) {
                this.RequestParams.Set("Scope", Connection.GetConnectionProperty("Permissions"));
            } else {
                flag = !Strings.IsNullOrEmpty(Connection.GetConnectionProperty("oauthclientid")) || !Strings.IsNullOrEmpty(Connection.GetConnectionProperty("oauthclientsecret"));
                if (!flag) {
                    this.RequestParams.Set("Scope", "public_profile,email,manage_pages,read_insights,ads_read,business_management");
                } else {
                    this.RequestParams.Set("Scope", "user_events,user_birthday,user_photos,user_videos,user_likes,user_hometown,user_location,user_tagged_places,read_insights,manage_pages,ads_read,publish_pages,business_management,instagram_basic,instagram_manage_insights");
                }
            }
        }
        this.RequestParams.Set("state", context.GetInput("State"));
        // When client_id matches a fixed app-id literal, or callback_url already equals the fixed
        // callback literal (both ignoring case), state and callback_url are replaced by fixed
        // values.
        flag = !Strings.EqualsIgnoreCase("YOUR_FACEBOOK_APP_ID", this.RequestParams.GetValue("client_id")) && !Strings.EqualsIgnoreCase("https://oauth.example/oauth/", this.RequestParams.GetValue("callback_url"));
        if (!flag) {
            this.RequestParams.Set("state", "http://localhost:33333/");
            this.RequestParams.Set("callback_url", "https://oauth.example/oauth/");
        }
        // An AccessToken already in RequestParams is output directly, with ExpiresIn taken from
        // the _persist_oauthexpiresin connection property, and no OAuth exchange runs.
        flag = Strings.IsNullOrEmpty(this.RequestParams.GetValue("AccessToken"));
        if (!flag) {
            context.SetOutput("ExpiresIn", Connection.GetConnectionProperty("_persist_oauthexpiresin"));
            context.SetOutput("oauthaccesstoken", this.RequestParams.GetValue("AccessToken"));
            context.iU();
        } else {
            // Any exception from the OAuth run is rethrown wrapped in ConnectorException.
            try {
                ((CommandRunner)context).eD(new OAuthConnector(), this.RequestParams);
            } catch (global::System.Exception ex) {
                throw new ConnectorException(ex);
            }
        }
    }
  }
}

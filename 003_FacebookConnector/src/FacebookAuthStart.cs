/*
 * Prepares a request for a Facebook authorization URL. Execute fills RequestParams with the
 * callback URL, permission scope, auth type and state, taken from the request inputs and
 * connection properties. It then runs AuthorizationUrl on the model cast to CommandRunner.
 * GetDescription returns the metadata text describing those inputs and the URL output.
 */
using EvdeFen.Sql;
using System;

namespace FacebookConnector
{
    internal class FacebookAuthStart : ReportRequestBase, IRequestHandler
    {
        /// <summary>
        /// The Permissions default listed here matches the scope Execute uses when oauthclientid or
        /// oauthclientsecret is set; without either, a shorter list applies.
        /// </summary>
        public string GetDescription()
        {
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
            stringBuilder.Append("<mirorel:info    desc='Gets an AuthURL from Facebook. You will request the auth token from this URL.'>");
            stringBuilder.Append("<input name='CallbackUrl' " + "description='The URL the user will be redirected to after authorizing your application. This value must match the Site URL and App Domain in the Facebook app settings.'/>");
            stringBuilder.Append("<input name='Permissions' " + "description='A comma-separated list of permissions to request from the user. " + "Please check the Facebook API for a list of available permissions.' " + " default='user_events,user_birthday,user_photos,user_videos,user_likes,user_hometown,user_location,user_tagged_places,read_insights,manage_pages,ads_read,publish_pages,business_management,instagram_basic,instagram_manage_insights'/>");
            stringBuilder.Append("<input name='AuthType'    " + "description='An optional parameter to pass Facebook. Set the value to rerequest to request the " + "same permissions again if the user declined some of them.' />");
            stringBuilder.Append("<output name='URL' desc='The authorization URL, entered into a Web browser to obtain the verifier token and authorize your app.'/>");
            stringBuilder.Append("</mirorel:info>");
            return stringBuilder.ToString();
        }
        public void Execute(IRequestContext mirorelModel)
        {
            Configure(mirorelModel, false);
            string callbackUrl;
            if (!Strings.IsNullOrEmpty(mirorelModel.GetInput("CallbackUrl")))
            {
                // A trailing slash is ensured before storing, so callback_url may differ from the
                // raw input; when the input is empty, callback_url is not set here.
                callbackUrl = ReportRequestBase.EnsureTrailingSlash(mirorelModel.GetInput("CallbackUrl"));
                RequestParams.Set("callback_url", callbackUrl);
            }
            // Scope comes from the first source present: the Permissions input, then the
            // Permissions connection property, then a default chosen by whether app credentials
            // exist.
            if (!Strings.IsNullOrEmpty(mirorelModel.GetInput("Permissions")))
            {
                RequestParams.Set("Scope", mirorelModel.GetInput("Permissions"));
            }
            else if (!Strings.IsNullOrEmpty(Connection.GetConnectionProperty("Permissions")))
            {
                RequestParams.Set("Scope", Connection.GetConnectionProperty("Permissions"));
            }
            else if (Strings.IsNullOrEmpty(Connection.GetConnectionProperty("oauthclientid")) && Strings.IsNullOrEmpty(Connection.GetConnectionProperty("oauthclientsecret")))
            {
                // The shorter default applies only when both oauthclientid and oauthclientsecret
                // are empty; if just one is set, the full list below is used.
                RequestParams.Set("Scope", "public_profile,email,manage_pages,read_insights,ads_read,business_management");
            }
            else
            {
                RequestParams.Set("Scope", "user_events,user_birthday,user_photos,user_videos,user_likes,user_hometown,user_location,user_tagged_places,read_insights,manage_pages,ads_read,publish_pages,business_management,instagram_basic,instagram_manage_insights");
            }
            // auth_type and state are set even when their inputs are empty.
            RequestParams.Set("auth_type", mirorelModel.GetInput("AuthType"));
            RequestParams.Set("state", mirorelModel.GetInput("State"));
            // Any exception from the AuthorizationUrl call is wrapped in ConnectorException.
            try
            {
                ((CommandRunner)mirorelModel).eD(new AuthorizationUrl(), RequestParams);
            }
            catch (Exception ex)
            {
                throw new ConnectorException(ex);
            }
        }
    }
}

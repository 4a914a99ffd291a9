/*
 * Handles a refresh request by testing the connection with oauthrefreshtoken used as AccessToken.
 * It then returns that same token as both the refresh token and the access token, with a fixed
 * expiresin.
 */
using EvdeFen.Sql;

namespace FacebookConnector
{
    internal class OAuthRefreshTokenHandler : ReportRequestBase, IRequestHandler
    {
        public string GetDescription()
        {
            return null;
        }
        public void Execute(IRequestContext mirorelModel)
        {
            Begin(mirorelModel);
            RequestParams.Set("AccessToken", mirorelModel.GetInput("oauthrefreshtoken"));
            // If the test throws, none of the outputs below are set.
            new TestConnectionOperation().TestConnection(mirorelModel, RequestParams);
            mirorelModel.SetOutput("oauthrefreshtoken", mirorelModel.GetInput("oauthrefreshtoken"));
            mirorelModel.SetOutput("oauthaccesstoken", mirorelModel.GetInput("oauthrefreshtoken"));
            mirorelModel.SetOutput("expiresin", "" + 2592000);
            mirorelModel.iU();
        }
    }
}

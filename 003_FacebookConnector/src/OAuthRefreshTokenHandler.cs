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
            RequestParams.Set("AccessToken", mirorelModel.wn("oauthrefreshtoken"));
            new TestConnectionOperation().TestConnection(mirorelModel, RequestParams);
            mirorelModel.eB("oauthrefreshtoken", mirorelModel.wn("oauthrefreshtoken"));
            mirorelModel.eB("oauthaccesstoken", mirorelModel.wn("oauthrefreshtoken"));
            mirorelModel.eB("expiresin", "" + 2592000);
            mirorelModel.iU();
        }
    }
}

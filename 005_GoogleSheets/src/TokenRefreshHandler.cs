/*
 * Refreshes OAuth tokens and returns them as one output row. Execute loads the settings, calls Ob
 * with "refresh" on them and runs the ApplyOptions hook. It then runs OAuthFlowRunner.F in mode 0
 * and writes the access token, refresh token and ExpiresIn through the overridable WriteTokens.
 */
namespace GoogleSheets
{
    /// <summary>
    /// Refreshes the OAuth tokens.
    /// </summary>
    internal class TokenRefreshHandler : IApiMethod
    {

        public string GetDisplayName()
        {
            return null;
        }

        public void Execute(IRequestContext a)
        {
            var tokenset = IOAuthSettings.ah(a);
            tokenset.Ob("refresh");

            this.ApplyOptions(a, tokenset);

            OAuthFlowRunner.F(tokenset, a, true, 0);

            this.WriteTokens(a, tokenset);
        }

        /// <summary>
        /// Intermediate hooked event.
        /// </summary>
        /// <param name="a"></param>
        /// <param name="b"></param>
        public virtual void ApplyOptions(IRequestContext a, IOAuthSettings b)
        {
        }

        public virtual void WriteTokens(IRequestContext x, IOAuthSettings y)
        {
            x.AddOutput("OAuthAccessToken", y.ad());
            x.AddOutput("OAuthRefreshToken", y.cc());
            x.AddOutput("ExpiresIn", "" + y.co());
            x.PushOutput();
        }
    }
}

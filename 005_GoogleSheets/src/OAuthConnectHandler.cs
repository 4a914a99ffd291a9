/*
 * Runs an OAuth authorization flow and returns the tokens as one output row. Execute loads the
 * OAuth settings, copies the scope input into them and lets ApplyOptions adjust them. It then
 * calls OAuthFlowRunner.F in mode 0 when AuthMode equals WEB, ignoring case, and in mode 1
 * otherwise. WriteTokens emits the access token, the refresh token and ExpiresIn.
 */
using System;

namespace GoogleSheets
{
	internal class OAuthConnectHandler : IApiMethod
	{
		protected internal IOAuthSettings tokens;

		/// <summary>
		/// Runs the authentication request.
		/// </summary>
		/// <param name="a"/>
		/// <exception cref="ApiException"/>
		public void Execute(IRequestContext a)
		{
			this.tokens = IOAuthSettings.ah(a);

			if (!ErrorContext.fY(a.GetInput("scope")))
			{
				this.tokens.ay().p("scope", a.GetInput("scope"));
			}

			this.ApplyOptions(a, this.tokens);

			var authMode = a.GetInput("AuthMode");
			try
			{
				if (!ErrorContext.fY(authMode) && ErrorContext.EqualsIC(authMode, "WEB"))
				{
					OAuthFlowRunner.F(this.tokens, a, true, 0);
				}
				else
				{
					OAuthFlowRunner.F(this.tokens, a, true, 1);
				}
			}
			catch (ApiException oException)
			{
				// Only the exact timeout text is turned into a 500 error that lists likely causes;
				// every other ApiException is rethrown unchanged.
				if (oException.s().Equals("Timeout. Please try again."))
				{
					throw ErrorMessages.CreateException("500", "Request timed out. Either there is a server issue, or you've entered wrong credentials or wrong callback url.");
				}

				throw oException;
			}

			this.WriteTokens(a, this.tokens);
		}

		/// <summary>
		/// Subclass hook that runs after scope is set and before the flow starts.
		/// </summary>
		public virtual void ApplyOptions(IRequestContext b, IOAuthSettings c)
		{
		}

		public virtual void WriteTokens(IRequestContext x, IOAuthSettings y)
		{
			x.AddOutput("OAuthAccessToken", y.ad());
			x.AddOutput("OAuthRefreshToken", y.cc());
			x.AddOutput("ExpiresIn", "" + y.co());
			x.PushOutput();
		}
		public string GetDisplayName()
		{
			return String.Empty;
		}
	}
}

/*
 * Builds the authorization URL without running the whole flow. It loads the OAuth settings,
 * applies the scope input and the ApplyOptions hook, and outputs the result of the three-argument
 * OAuthFlowRunner.F as one row with a url column.
 */
using System;

namespace GoogleSheets
{
	internal class OAuthUrlHandler : IApiMethod
	{
		public string GetDisplayName()
		{
			return String.Empty;
		}

		/// <summary>
		/// Returns auth URL to the user.
		/// </summary>
		/// <param name="c"></param>
		public void Execute(IRequestContext c)
		{
			var strtokenset = IOAuthSettings.ah(c);

			if (!ErrorContext.fY(c.GetInput("scope")))
			{
				strtokenset.ay().p("scope", c.GetInput("scope"));
			}

			this.ApplyOptions(c, strtokenset);
			var url = OAuthFlowRunner.F(strtokenset, c, true);
			c.AddOutput("url", url);
			c.PushOutput();
		}

		public virtual void ApplyOptions(IRequestContext b, IOAuthSettings tokenset)
		{
		}
	}
}

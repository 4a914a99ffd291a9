/*
 * Logs in by POSTing a JSON body with CompanyDB, UserName and Password to the url variable plus
 * "Login". The response cookies are then stored in the "cookies" property as name=value lines
 * separated by CRLF, and a result is pushed.
 */
using System;


namespace ODataProvider
{
	internal class SessionLoginHandler : JsonRequestSender, ConnectionCommandBase
	{
		/// <summary>
		/// Because the class lists ConnectionCommandBase again, calls through that interface reach
		/// this hiding Execute instead of the base one.
		/// </summary>
		public new void Execute(CommandArguments sm)
		{
			string url = sm.GetVariable("url");
			// A null url skips the slash and becomes just "Login"; a url that already ends in "/"
			// does not get a second one.
			if (url != null && !url.EndsWith("/"))
				url += "/";

			url += "Login";

			string[] loginValues = new string[] { StringHelper.QuoteJson(sm.GetVariable("companydb") ?? ""), StringHelper.QuoteJson(sm.GetVariable("user") ?? ""), StringHelper.QuoteJson(sm.GetVariable("password") ?? "") };
			// autocharset is off, so no response body is processed, and cookie grabbing is on so
			// that Sender can supply cookies below.
			this.SendRequest(sm, "{" + StringHelper.Format("\"CompanyDB\": {0}, \"UserName\": {1}, \"Password\": {2}", loginValues) + "}", "POST", url, null, false, true);


			CamlStringBuilder cookies = new CamlStringBuilder();
			NameValueStore ResponseHeaders = this.Sender.GetCookies();
			KeyEnumerator keyiter = ResponseHeaders.i();
			while (keyiter.Dn())
			{
				string responseheaderkey = (string)keyiter.DS();
				cookies.vQ(cookies.X() > 0 ? "\r\n" : "").vQ(responseheaderkey + @"=" + ResponseHeaders.r(responseheaderkey));
			}

			sm.SetProperty("cookies", cookies.ToString());
			sm.PushResult();
		}

		public new string GetResponseBody()
		{
			return "";
		}
	}
}

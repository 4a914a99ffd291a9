/*
 * Obtains SharePoint Online security cookies, either with a user and password or through single
 * sign-on, and emits them with their expiry as one row. Execute checks the inputs and sets the
 * SharePoint Online authentication options on an IOptionWriterPublic request. It then reads the
 * SPOnlineSecurityCookies and SPOnlineSecurityExpires settings. A finally block writes the
 * request's recorded log to logfile when one is given. The rsbevent field lets WritePacked reach
 * CertificateFilter while the request runs.
 */
using System;

namespace ODataProvider
{
	internal class SharePointCookieActivity : ConnectionCommandBase, IJsonStringWriter
	{
		private CommandArguments rsbevent;

		public string GetDescription()
		{
			string info = "<mirorel:info desc='Get SharePoint Online Cookie.'>" +
										DescriptionBuilder.build(SharePointConnectionBuilder.ProviderAlias) +
										SharePointConnectionBuilder.CoreInputsSchema +
										"</mirorel:info>";
			return info;
		}

		public void Execute(CommandArguments rsbevent)
		{
			this.rsbevent = rsbevent;
			string user = rsbevent.get("user");
			string password = rsbevent.get("password");
			string url = rsbevent.get("siteurl");
			string soapstsurl = rsbevent.get("stsURL");

			bool usesso = StringHelper.toBoolean(rsbevent.get("usesso"), false);
			bool usessl = StringHelper.toBoolean(rsbevent.get("usesystemsspi"), false);
			string authscheme = StringHelper.isEmpty(rsbevent.get("")) ? "none" : rsbevent.get("").ToLower();

			// Without SSO, user, password and site URL are all required; with SSO, only the site
			// URL is.
			if (!usesso && (StringHelper.isEmpty(user) || StringHelper.isEmpty(password) || StringHelper.isEmpty(url)))
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "The user, password, or site URL cannot be empty.", new object[0]);
			}

			if (usesso && StringHelper.isEmpty(url))
			{
				throw ErrorMessages.CreateError("SharePoint Exception", "The site URL cannot be empty.", new object[0]);
			}

			IOptionWriterPublic request = new IOptionWriterPublic(this);
			SharePointConnectionBuilder.WriteOptionsPublic(rsbevent, request);

			request.setUserName(user);
			request.setUrl(url);
			request.setOptionalConnectionSetting("SPOnlineAuth=true");
			request.setOptionalConnectionSetting("LogSPOnline=true");

			request.setPassword(password);
			if(!StringHelper.isEmpty(soapstsurl))
				request.setOptionalConnectionSetting("SPOnlineSTS="+soapstsurl);
			if (usesso)
			{
				request.setOptionalConnectionSetting("SPOnlineSSO=true");
				request.setOptionalConnectionSetting("FollowRedirects=1");

				// negotiate or kerberos selects ADFS scheme 5; any other value, including the
				// default none, selects 4.
				if (authscheme.Equals("negotiate") || authscheme.Equals("kerberos"))
				{
					request.setOptionalConnectionSetting("SPOnlineADFSAuthScheme=5");
				}
				else
				{
					request.setOptionalConnectionSetting("SPOnlineADFSAuthScheme=4");
				}
			}

			if (usessl)
				request.setOptionalConnectionSetting("UseSystemSSPI=True");

			try
			{
				rsbevent.put("cookie", (request.setOptionalConnectionSetting("SPOnlineSecurityCookies")));
				String expires = request.setOptionalConnectionSetting("SPOnlineSecurityExpires");

				if (StringHelper.isEmpty(expires))
				{
					rsbevent.put("expires", "");
				}
				else
				{
					// The expires text is parsed, and its getTime value is stored after integer
					// division by 60, so 7200 gives 120. An empty expires stores an empty string
					// instead.
					DateTimeParser expirationtime = DateTimeParser.parse(expires);
					long expiresin = expirationtime.getTime();
					rsbevent.put("expires", "" + (expiresin / 60));
				}
			}
			finally
			{
				// Any exception while writing the log is swallowed, so logging cannot replace the
				// outcome of the cookie request.
				try
				{
					String logfile = rsbevent.get("logfile");
					if (!StringHelper.isEmpty(logfile))
					{
						String log = request.setOptionalConnectionSetting("RecordToString");
						if (!StringHelper.isEmpty(log))
						{
							String connectionId = rsbevent.get("ConnectionId");
							Logger.getinstance(logfile).log( 2,
																	"[Connection: {0}]\t{1}",
																	new string[] { connectionId,
																	StringHelper.valueOf(log) + "\r\n" }
																	);
						}
					}
				}
				catch (System.Exception)
				{

				}
			}
			// Reached only when reading the cookie did not throw; an exception leaves Execute
			// through the finally block before this line.
			rsbevent.cloneandexpire();
		}

		public void WriteString(String text) { }

		public void WriteNumbered(int code, String text) { }

		public void WriteTriple(int code, String text, String nativecode, String nativetext) { }

		public void WritePacked(byte[] imagedata, String widths, String heights, String density, bool[] cancelflag)
		{
			try {
				cancelflag[0] = CertificateFilter.displayimage(rsbevent, imagedata, cancelflag[0]);
			} catch (System.Exception) { cancelflag[0] = false; }

		}
		public void WriteTail(String asyncid) { }
	}
}

/*
 * Fills empty OAuth settings from the connection that the script language service returns for
 * _connection, so values given on the command win over connection values. With no connection,
 * settings stays as it was. Beyond key-by-key copies, it defaults OAuthVersion to 1.0 and expands
 * OAuthParams into OAuthParam: entries. It also upper-cases a grant type taken from the connection
 * and, for the password grant, brings in the user and password.
 */
using System;


namespace ODataProvider
{
    internal class OAuthSettingsCopier
    {

		public static void CopySettings(CommandArguments args, BuilderState settings)
		{
			// The service is cast directly, so a language.service entry of another type makes the
			// cast throw.
			ScriptLanguageService languageService = (ScriptLanguageService)(args.GetService("language.service"));
			
			BuilderState connection = languageService.Qv("_connection");
		
			if (connection != null)
			{
				// connectionobject is copied without an emptiness check, so it replaces any value
				// already in settings.
				settings.PutValue("connectionobject", connection.GetValue("connectionobject"));

				// OAuthVersion is taken from the command value first, then the connection value,
				// and falls back to 1.0.
				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthVersion")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthVersion"))))
				{
					settings.PutValue("OAuthVersion", connection.GetValue("OAuthVersion"));
				}
				else if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthVersion")))
				{
					settings.PutValue("OAuthVersion", "1.0");
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAccessToken")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthAccessToken"))))
				{
					settings.PutValue("OAuthAccessToken", connection.GetValue("OAuthAccessToken"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthRefreshToken")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthRefreshToken"))))
				{
					settings.PutValue("OAuthRefreshToken", connection.GetValue("OAuthRefreshToken"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAccessTokenSecret")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthAccessTokenSecret"))))
				{
					settings.PutValue("OAuthAccessTokenSecret", connection.GetValue("OAuthAccessTokenSecret"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthClientId")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthClientId"))))
				{
					settings.PutValue("OAuthClientId", connection.GetValue("OAuthClientId"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthClientSecret")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthClientSecret"))))
				{
					settings.PutValue("OAuthClientSecret", connection.GetValue("OAuthClientSecret"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("CallbackUrl")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("CallbackUrl"))))
				{
					settings.PutValue("CallbackUrl", connection.GetValue("CallbackUrl"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAuthorizationUrl")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthAuthorizationUrl"))))
				{
					settings.PutValue("OAuthAuthorizationUrl", connection.GetValue("OAuthAuthorizationUrl"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthAccessTokenUrl")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthAccessTokenUrl"))))
				{
					settings.PutValue("OAuthAccessTokenUrl", connection.GetValue("OAuthAccessTokenUrl"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthRefreshTokenUrl")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthRefreshTokenUrl"))))
				{
					settings.PutValue("OAuthRefreshTokenUrl", connection.GetValue("OAuthRefreshTokenUrl"));
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthRequestTokenUrl")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthRequestTokenUrl"))))
				{
					settings.PutValue("OAuthRequestTokenUrl", connection.GetValue("OAuthRequestTokenUrl"));
				}

				if (!(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthParams"))))
				{
					// The OAuthParams text is passed to sZ with a comma, and each resulting entry
					// must have the form name=value.
					string[] pairs = StringHelper.sZ(connection.GetValue("OAuthParams"), ",");
					int index = 0;

					while (index < pairs.Length)
					{
						// An entry with no '=' or one ending in '=' stops the command, so scope=
						// is rejected. a=b=c is accepted with name a and value b=c, because only
						// the first '=' splits.
						if (pairs[index].IndexOf("=") == -1 || pairs[index].IndexOf("=") == pairs[index].Length - 1)
						{
							throw new CompileException("OAuthConnection", "Invalid OAuth parameter. Use the syntax paramname=value.");
						}

						string pair = pairs[index];
						string name = TextHelper.Substring(pair, 0, pairs[index].IndexOf("="));
						string value = TextHelper.Substring(pair, pairs[index].IndexOf("=") + 1, pairs[index].Length);
						// A parameter already set on the command is not replaced by the
						// connection's value.
						if (StringHelper.IsNullOrEmpty(settings.GetValue("OAuthParam:" + name)))
						{
							settings.PutValue("OAuthParam:" + name, value);
						}

						index++;
					}
				}

				string grantType = settings.GetValue("GrantType");
				// The grant type is settled before the PASSWORD check, so a grant type set only on
				// the connection also brings in user and password. A connection value is
				// upper-cased, while a command value is kept as given and compared
				// case-insensitively.
				if (StringHelper.IsNullOrEmpty(grantType) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthGrantType"))))
				{
					grantType = connection.GetValue("OAuthGrantType").ToUpper();
					settings.PutValue("GrantType", grantType);
				}

				if (!(StringHelper.IsNullOrEmpty(grantType)) && TextHelper.EqualsIgnoreCase(grantType, "PASSWORD"))
				{
					if (StringHelper.IsNullOrEmpty(settings.GetValue("user")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("User"))))
					{
						settings.PutValue("user", connection.GetValue("User"));
					}

					if (StringHelper.IsNullOrEmpty(settings.GetValue("password")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("Password"))))
					{
						settings.PutValue("password", connection.GetValue("Password"));
					}
				}

				if (StringHelper.IsNullOrEmpty(settings.GetValue("otheroptions")) && !(StringHelper.IsNullOrEmpty(connection.GetValue("OAuthOptions"))))
				{
					settings.PutValue("otheroptions", connection.GetValue("OAuthOptions"));
				}

				StringHelper.ew(settings, connection);
			}
		}

    }
}

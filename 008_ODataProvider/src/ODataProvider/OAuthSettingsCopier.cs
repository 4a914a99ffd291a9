using System;


namespace ODataProvider
{
    internal class OAuthSettingsCopier
    {

		public static void CopySettings(CommandArguments args, BuilderState settings)
		{
			ScriptLanguageService languageService = (ScriptLanguageService)(args.GetService("language.service"));
			
			BuilderState connection = languageService.Qv("_connection");
		
			if (connection != null)
			{
				settings.AI("connectionobject", connection.GetValue("connectionobject"));

				if (StringHelper.GD(settings.GetValue("OAuthVersion")) && !(StringHelper.GD(connection.GetValue("OAuthVersion"))))
				{
					settings.AI("OAuthVersion", connection.GetValue("OAuthVersion"));
				}
				else if (StringHelper.GD(settings.GetValue("OAuthVersion")))
				{
					settings.AI("OAuthVersion", "1.0");
				}

				if (StringHelper.GD(settings.GetValue("OAuthAccessToken")) && !(StringHelper.GD(connection.GetValue("OAuthAccessToken"))))
				{
					settings.AI("OAuthAccessToken", connection.GetValue("OAuthAccessToken"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthRefreshToken")) && !(StringHelper.GD(connection.GetValue("OAuthRefreshToken"))))
				{
					settings.AI("OAuthRefreshToken", connection.GetValue("OAuthRefreshToken"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthAccessTokenSecret")) && !(StringHelper.GD(connection.GetValue("OAuthAccessTokenSecret"))))
				{
					settings.AI("OAuthAccessTokenSecret", connection.GetValue("OAuthAccessTokenSecret"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthClientId")) && !(StringHelper.GD(connection.GetValue("OAuthClientId"))))
				{
					settings.AI("OAuthClientId", connection.GetValue("OAuthClientId"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthClientSecret")) && !(StringHelper.GD(connection.GetValue("OAuthClientSecret"))))
				{
					settings.AI("OAuthClientSecret", connection.GetValue("OAuthClientSecret"));
				}

				if (StringHelper.GD(settings.GetValue("CallbackUrl")) && !(StringHelper.GD(connection.GetValue("CallbackUrl"))))
				{
					settings.AI("CallbackUrl", connection.GetValue("CallbackUrl"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthAuthorizationUrl")) && !(StringHelper.GD(connection.GetValue("OAuthAuthorizationUrl"))))
				{
					settings.AI("OAuthAuthorizationUrl", connection.GetValue("OAuthAuthorizationUrl"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthAccessTokenUrl")) && !(StringHelper.GD(connection.GetValue("OAuthAccessTokenUrl"))))
				{
					settings.AI("OAuthAccessTokenUrl", connection.GetValue("OAuthAccessTokenUrl"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthRefreshTokenUrl")) && !(StringHelper.GD(connection.GetValue("OAuthRefreshTokenUrl"))))
				{
					settings.AI("OAuthRefreshTokenUrl", connection.GetValue("OAuthRefreshTokenUrl"));
				}

				if (StringHelper.GD(settings.GetValue("OAuthRequestTokenUrl")) && !(StringHelper.GD(connection.GetValue("OAuthRequestTokenUrl"))))
				{
					settings.AI("OAuthRequestTokenUrl", connection.GetValue("OAuthRequestTokenUrl"));
				}

				if (!(StringHelper.GD(connection.GetValue("OAuthParams"))))
				{
					string[] pairs = StringHelper.sZ(connection.GetValue("OAuthParams"), ",");
					int index = 0;

					while (index < pairs.Length)
					{
						if (pairs[index].IndexOf("=") == -1 || pairs[index].IndexOf("=") == pairs[index].Length - 1)
						{
							throw new CompileException("OAuthConnection", "Invalid OAuth parameter. Use the syntax paramname=value.");
						}

						string pair = pairs[index];
						string name = TextHelper.Substring(pair, 0, pairs[index].IndexOf("="));
						string value = TextHelper.Substring(pair, pairs[index].IndexOf("=") + 1, pairs[index].Length);
						if (StringHelper.GD(settings.GetValue("OAuthParam:" + name)))
						{
							settings.AI("OAuthParam:" + name, value);
						}

						index++;
					}
				}

				string grantType = settings.GetValue("GrantType");
				if (StringHelper.GD(grantType) && !(StringHelper.GD(connection.GetValue("OAuthGrantType"))))
				{
					grantType = connection.GetValue("OAuthGrantType").ToUpper();
					settings.AI("GrantType", grantType);
				}

				if (!(StringHelper.GD(grantType)) && TextHelper.EqualsIgnoreCase(grantType, "PASSWORD"))
				{
					if (StringHelper.GD(settings.GetValue("user")) && !(StringHelper.GD(connection.GetValue("User"))))
					{
						settings.AI("user", connection.GetValue("User"));
					}

					if (StringHelper.GD(settings.GetValue("password")) && !(StringHelper.GD(connection.GetValue("Password"))))
					{
						settings.AI("password", connection.GetValue("Password"));
					}
				}

				if (StringHelper.GD(settings.GetValue("otheroptions")) && !(StringHelper.GD(connection.GetValue("OAuthOptions"))))
				{
					settings.AI("otheroptions", connection.GetValue("OAuthOptions"));
				}

				StringHelper.ew(settings, connection);
			}
		}

    }
}

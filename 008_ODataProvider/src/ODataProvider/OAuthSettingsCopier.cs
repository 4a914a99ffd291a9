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
				settings.AI("connectionobject", connection.Dk("connectionobject"));

				if (StringHelper.GD(settings.Dk("OAuthVersion")) && !(StringHelper.GD(connection.Dk("OAuthVersion"))))
				{
					settings.AI("OAuthVersion", connection.Dk("OAuthVersion"));
				}
				else if (StringHelper.GD(settings.Dk("OAuthVersion")))
				{
					settings.AI("OAuthVersion", "1.0");
				}

				if (StringHelper.GD(settings.Dk("OAuthAccessToken")) && !(StringHelper.GD(connection.Dk("OAuthAccessToken"))))
				{
					settings.AI("OAuthAccessToken", connection.Dk("OAuthAccessToken"));
				}

				if (StringHelper.GD(settings.Dk("OAuthRefreshToken")) && !(StringHelper.GD(connection.Dk("OAuthRefreshToken"))))
				{
					settings.AI("OAuthRefreshToken", connection.Dk("OAuthRefreshToken"));
				}

				if (StringHelper.GD(settings.Dk("OAuthAccessTokenSecret")) && !(StringHelper.GD(connection.Dk("OAuthAccessTokenSecret"))))
				{
					settings.AI("OAuthAccessTokenSecret", connection.Dk("OAuthAccessTokenSecret"));
				}

				if (StringHelper.GD(settings.Dk("OAuthClientId")) && !(StringHelper.GD(connection.Dk("OAuthClientId"))))
				{
					settings.AI("OAuthClientId", connection.Dk("OAuthClientId"));
				}

				if (StringHelper.GD(settings.Dk("OAuthClientSecret")) && !(StringHelper.GD(connection.Dk("OAuthClientSecret"))))
				{
					settings.AI("OAuthClientSecret", connection.Dk("OAuthClientSecret"));
				}

				if (StringHelper.GD(settings.Dk("CallbackUrl")) && !(StringHelper.GD(connection.Dk("CallbackUrl"))))
				{
					settings.AI("CallbackUrl", connection.Dk("CallbackUrl"));
				}

				if (StringHelper.GD(settings.Dk("OAuthAuthorizationUrl")) && !(StringHelper.GD(connection.Dk("OAuthAuthorizationUrl"))))
				{
					settings.AI("OAuthAuthorizationUrl", connection.Dk("OAuthAuthorizationUrl"));
				}

				if (StringHelper.GD(settings.Dk("OAuthAccessTokenUrl")) && !(StringHelper.GD(connection.Dk("OAuthAccessTokenUrl"))))
				{
					settings.AI("OAuthAccessTokenUrl", connection.Dk("OAuthAccessTokenUrl"));
				}

				if (StringHelper.GD(settings.Dk("OAuthRefreshTokenUrl")) && !(StringHelper.GD(connection.Dk("OAuthRefreshTokenUrl"))))
				{
					settings.AI("OAuthRefreshTokenUrl", connection.Dk("OAuthRefreshTokenUrl"));
				}

				if (StringHelper.GD(settings.Dk("OAuthRequestTokenUrl")) && !(StringHelper.GD(connection.Dk("OAuthRequestTokenUrl"))))
				{
					settings.AI("OAuthRequestTokenUrl", connection.Dk("OAuthRequestTokenUrl"));
				}

				if (!(StringHelper.GD(connection.Dk("OAuthParams"))))
				{
					string[] pairs = StringHelper.sZ(connection.Dk("OAuthParams"), ",");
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
						if (StringHelper.GD(settings.Dk("OAuthParam:" + name)))
						{
							settings.AI("OAuthParam:" + name, value);
						}

						index++;
					}
				}

				string grantType = settings.Dk("GrantType");
				if (StringHelper.GD(grantType) && !(StringHelper.GD(connection.Dk("OAuthGrantType"))))
				{
					grantType = connection.Dk("OAuthGrantType").ToUpper();
					settings.AI("GrantType", grantType);
				}

				if (!(StringHelper.GD(grantType)) && TextHelper.EqualsIgnoreCase(grantType, "PASSWORD"))
				{
					if (StringHelper.GD(settings.Dk("user")) && !(StringHelper.GD(connection.Dk("User"))))
					{
						settings.AI("user", connection.Dk("User"));
					}

					if (StringHelper.GD(settings.Dk("password")) && !(StringHelper.GD(connection.Dk("Password"))))
					{
						settings.AI("password", connection.Dk("Password"));
					}
				}

				if (StringHelper.GD(settings.Dk("otheroptions")) && !(StringHelper.GD(connection.Dk("OAuthOptions"))))
				{
					settings.AI("otheroptions", connection.Dk("OAuthOptions"));
				}

				StringHelper.ew(settings, connection);
			}
		}

    }
}

/*
 * Holds the description XML fragments shared by the HTTP operations, together with the routines
 * those operations use on each response. The static constructor fills every fragment once; g joins
 * the settings inputs, the proxy, firewall and SSL inputs, and the standard outputs. u and
 * x(context, headers) copy response cookies and headers into outputs under sanitized names.
 * x(content) hashes the response body for the guid output. r wraps the input item in request
 * settings that always carry a connection pool key.
 */
namespace ceo190K {
	using System;
	using System.Text;
	internal sealed class HttpOperationHelpers {
		/// <summary>
		/// Output declarations for status code, content, cookies, allcookies and headers. They are
		/// appended as the last part of g.
		/// </summary>
		public static string dfq;
		/// <summary>
		/// Input declarations for user, password and authscheme.
		/// </summary>
		public static string e;
		/// <summary>
		/// Input declarations for the OAuth version, token and client values.
		/// </summary>
		public static string w;
		/// <summary>
		/// Input declarations for the repeated paramname and paramvalue pairs. Only operations that
		/// send form parameters include it.
		/// </summary>
		public static string y;
		public static string g;
		/// <summary>
		/// Keeps only '@', digits and ASCII letters, so "Set-Cookie" becomes "SetCookie" and
		/// "my_id" becomes "myid". Other characters, including non-ASCII letters, are dropped.
		/// </summary>
		private static string K(string name) {
			string result = "";
			for (int index = 0; index < name.Length; index++) {
				char ch = name[index];
				bool skip;
				if (ch != '@') {
					if ((ch < '0' || ch > '9') && (ch < 'A' || ch > 'Z')) {
						skip = ch < 'a' || ch > 'z';
					}
					else {
						skip = false;
					}
				}
				else {
					skip = false;
				}

				if (!skip) {
					result = result + ch;
				}
			}

			return result;
		}
		/// <summary>
		/// A cookie whose value is an ObjectList is published once per value under "cookie:name#",
		/// and a plain string goes under "cookie:name". For cookies a="1" and b=["x","y"],
		/// allcookies is "a=1;b=x;b=y;".
		/// </summary>
		public static void u(OperationContext context, OrderedNameMap cookies) {
			string allCookies = "";
			KeyCursor names = cookies.GetKeyCursor();
			bool check;
			while (names.MoveNext()) {
				string name = (string)names.Key();
				check = !(cookies.Get(name) is ObjectList);
				if (!check) {
					ObjectList values = (ObjectList)cookies.Get(name);
					for (int index = 0; index < values.Size(); index++) {
						string value = (string)values.Get(index);
						context.SetOutput("cookie:" + K(name) + "#", value);
						// allcookies uses the raw cookie name, not the sanitized one used in the
						// output key.
						allCookies = allCookies + name + "=" + value + ";";
					}
				}
				else {
					string value = (string)cookies.Get(name);
					context.SetOutput("cookie:" + K(name), value);
					allCookies = allCookies + name + "=" + value + ";";
				}
			}

			context.SetOutput("allcookies", allCookies);
		}
		/// <summary>
		/// Mirrors the cookie routine for headers: list values go under "header:name#", single
		/// values under "header:name". No combined string is built.
		/// </summary>
		public static void x(OperationContext context, OrderedNameMap headers) {
			KeyCursor names = headers.GetKeyCursor();
			bool check;
			while (names.MoveNext()) {
				string name = (string)names.Key();
				check = !(headers.Get(name) is ObjectList);
				if (!check) {
					ObjectList values = (ObjectList)headers.Get(name);
					for (int index = 0; index < values.Size(); index++) {
						string value = (string)values.Get(index);
						context.SetOutput("header:" + K(name) + "#", value);
					}
				}
				else {
					string value = (string)headers.Get(name);
					context.SetOutput("header:" + K(name), value);
				}
			}
		}
		/// <summary>
		/// Encodes the body as ASCII, takes its MD5 digest and returns that as Base64. The same
		/// content always yields the same guid.
		/// </summary>
		public static string x(string content) {
			return AL.ToBase64(AL.Md5(Encoding.ASCII.GetBytes(content)));
		}
		public static HttpRequestSettings r(OperationContext context) {
			OperationItem settings = context.Input();
			// The input item is used as is when it already has a connectionpoolkey.
			bool pooled = settings.CountIndexed("connectionpoolkey") > 0;
			if (!pooled) {
				// Without a pool key, a new item is built with the key "HttpOps" and the input's
				// attributes copied in. The caller's input item is never given the key by this
				// code.
				settings = context.NewItem();
				settings.SetAttribute("connectionpoolkey", "HttpOps");
				settings.CopyFrom(context.Input());
			}

			return new HttpRequestSettings(settings);
		}
		/// <summary>
		/// Runs once before first use, so every operation's Describe sees the same fully built g.
		/// </summary>
		static HttpOperationHelpers() {
			dfq = "<output name=statuscode     desc='The HTTP status code returned from the request.' /><output name=content        desc='The content of the HTTP response.' /><output name=cookie:*       desc='The cookies returned with the response.' /><output name=allcookies     desc='All of the cookies from the response, returned as a single string.' /><output name=header:*       desc='The headers returned with the response.' />";
			e = "<input name=user            desc='The username to authenticate with if the authscheme parameter is set to something other than None.' /><input name=password        desc='The password to authenticate with if the authscheme parameter is set to something other than None.' /><input name=authscheme      desc='The authorization mechanism to use. Only relevant if user and password are provided. Valid values are BASIC, DIGEST, and NTLM. Defaults to BASIC.' values='NONE,BASIC,DIGEST,NTLM' default='BASIC' />";
			w = "<input name='version' values='Disabled,1.0,2.0' default='Disabled' desc='The OAuth version. Use OAuth to authorize the request. Default is Disabled.'/><input name='token' desc='The request token for OAuth.'/><input name='token_secret' desc='The request token secret. OAuth 1.0 only.'/><input name='sign_method' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' desc='The signature method used to calculate the signature for OAuth 1.0.' /><input name='client_id' desc='The client Id. OAuth 1.0 only.'/><input name='client_secret' desc='The client secret. OAuth 1.0 only.'/>";
			y = "<input name=paramname#  desc='The name for each parameter to pass with the request.'/><input name=paramvalue# desc='The value for each parameter to pass with the request.'/>";
			string[] parts = new string[5];
			parts[0] = OperationInputInfo.SettingsInput("http");
			parts[1] = OperationInputInfo.GroupSettingsInput("http", "header");
			parts[2] = OperationInputInfo.GroupSettingsInput("http", "cookie");
			parts[3] = "<ns prefix='ssl' name='http://www.rssbus.com/ns?ssl/' /><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' /><input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/><input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/><input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/><input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/><input name=internalconfig#     desc='Sets an internal configuration setting.'/><input name='charset'           desc='The charset of the exchanged/transferred data.' default='UTF-8'/><input name=httpversion      desc='Version of the HTTP protocol to use.' values='1.0,1.1' default='1.1' /><input name=cookie:*         desc='Any cookies to add to the request.' /><input name=followredirects  desc='Whether or not to follow HTTP redirects.' values='TRUE,FALSE' default='TRUE' /><input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/><input name='sslclientcert'     desc='The name of the certificate store for the client certificate.' /><input name='sslclientcerttype' desc='The store type of the client certificate.' values='USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_BLOB,P7BFILE,P7BBLOB,SSHPUBLIC_KEY_FILE,PPKFILE,PPKBLOB,XMLFILE,XMLBLOB' /><input name='sslclientcertpassword' desc='The password of the client certificate.' /><input name='sslclientcertsubject' desc='The subject of the client certificate. Using an asterisk will find the first certificate in the store.' /><input name='logfile'           desc='The file where exchanged/transferred data is logged.'/><input name='verbosity'         desc='The detail level to use when logging the exchanged/transferred data to the file specified by the logfile input.'/><output name=ssl:issuer          desc='The issuer of the SSL certificate.' /><output name=ssl:subject         desc='The subject of the SSL certificate.' />";
			parts[4] = dfq;
			g = string.Concat(parts);
		}
	}
}

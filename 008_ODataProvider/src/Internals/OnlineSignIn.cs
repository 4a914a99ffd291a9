using System;
using System.Net;

namespace ODataProvider
{
	/// <summary>
	/// The SharePoint Online sign-in as HttpRequestHelper calls it: the federated login session
	/// (FederatedLoginSession) under the names its caller uses. The proxy settings go to the
	/// session's proxy, the certificate setting to the server certificate check.
	/// </summary>
	internal sealed class OnlineSignIn
	{
		private readonly FederatedLoginSession session = new FederatedLoginSession(null, null);
		private WebProxy proxy;

		/// <summary>A setting ("name=value" sets it; a plain name reads it: SPOnlineCookie, rawrequest ...).</summary>
		public string Config(string setting) { return session.Config(setting); }

		/// <summary>The user.</summary>
		public void SetUser(string user) { session.ba(user); }

		/// <summary>The password.</summary>
		public void SetPassword(string password) { session.bR(password); }

		/// <summary>The site signed in to (the application URN of the session).</summary>
		public void SetApplicationUrn(string url) { session.SetApplicationUrn(url); }

		/// <summary>The realm type (0 SharePoint Online).</summary>
		public void SetRealmType(int realmType) { session.SetRealmType(realmType); }

		/// <summary>Signs in (gets the security token).</summary>
		public void Authenticate() { session.Authenticate(); }

		/// <summary>The proxy server.</summary>
		public void SetProxyServer(string server) { proxy = new WebProxy(server, 80); session.rN(proxy); }

		/// <summary>The proxy port.</summary>
		public void SetProxyPort(int port) { if (proxy != null) proxy.Address = new UriBuilder(proxy.Address) { Port = port }.Uri; }

		/// <summary>The proxy user.</summary>
		public void SetProxyUser(string user) { if (proxy != null) proxy.Credentials = new NetworkCredential(user, Password()); }

		/// <summary>The proxy password.</summary>
		public void SetProxyPassword(string password) { if (proxy != null) proxy.Credentials = new NetworkCredential(User(), password); }

		/// <summary>The proxy authentication scheme (0 basic, 1 digest, 2 proprietary, 3 none, 4 NTLM): the framework negotiates it.</summary>
		public void SetProxyAuthScheme(int scheme) { }

		/// <summary>The proxy SSL type (0 auto, 1 always, 2 never, 3 tunnel): the framework's proxy tunnels.</summary>
		public void SetProxySSLType(int sslType) { }

		/// <summary>Whether the system proxy is taken.</summary>
		public void SetAutoDetectProxy(bool auto) { if (auto) session.rN(WebRequest.GetSystemWebProxy()); }

		/// <summary>The server certificate to take (the sslcert setting, as the operations check it).</summary>
		public void AcceptServerCertificate(string certificate)
		{
			ServicePointManager.ServerCertificateValidationCallback = (sender, cert, chain, errors) =>
				CertificateFilter.AcceptsCertificate(certificate, null, cert == null ? null : cert.GetRawCertData(), errors == System.Net.Security.SslPolicyErrors.None);
		}

		private string User() { NetworkCredential c = proxy.Credentials as NetworkCredential; return c == null ? "" : c.UserName; }

		private string Password() { NetworkCredential c = proxy.Credentials as NetworkCredential; return c == null ? "" : c.Password; }
	}
}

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
		public string qd(string setting) { return session.Config(setting); }

		/// <summary>The user.</summary>
		public void qb(string user) { session.ba(user); }

		/// <summary>The password.</summary>
		public void d(string password) { session.bR(password); }

		/// <summary>The site signed in to (the application URN of the session).</summary>
		public void q(string url) { session.SetApplicationUrn(url); }

		/// <summary>The realm type (0 SharePoint Online).</summary>
		public void b(int realmType) { session.SetRealmType(realmType); }

		/// <summary>Signs in (gets the security token).</summary>
		public void N() { session.Authenticate(); }

		/// <summary>The proxy server.</summary>
		public void m(string server) { proxy = new WebProxy(server, 80); session.rN(proxy); }

		/// <summary>The proxy port.</summary>
		public void W(int port) { if (proxy != null) proxy.Address = new UriBuilder(proxy.Address) { Port = port }.Uri; }

		/// <summary>The proxy user.</summary>
		public void qq(string user) { if (proxy != null) proxy.Credentials = new NetworkCredential(user, Password()); }

		/// <summary>The proxy password.</summary>
		public void r(string password) { if (proxy != null) proxy.Credentials = new NetworkCredential(User(), password); }

		/// <summary>The proxy authentication scheme (0 basic, 1 digest, 2 proprietary, 3 none, 4 NTLM): the framework negotiates it.</summary>
		public void N(int scheme) { }

		/// <summary>The proxy SSL type (0 auto, 1 always, 2 never, 3 tunnel): the framework's proxy tunnels.</summary>
		public void qg(int sslType) { }

		/// <summary>Whether the system proxy is taken.</summary>
		public void a(bool auto) { if (auto) session.rN(WebRequest.GetSystemWebProxy()); }

		/// <summary>The server certificate to take (the sslcert setting, as the operations check it).</summary>
		public void qk(string certificate)
		{
			ServicePointManager.ServerCertificateValidationCallback = (sender, cert, chain, errors) =>
				CertificateFilter.AcceptsCertificate(certificate, null, cert == null ? null : cert.GetRawCertData(), errors == System.Net.Security.SslPolicyErrors.None);
		}

		private string User() { NetworkCredential c = proxy.Credentials as NetworkCredential; return c == null ? "" : c.UserName; }

		private string Password() { NetworkCredential c = proxy.Credentials as NetworkCredential; return c == null ? "" : c.Password; }
	}
}

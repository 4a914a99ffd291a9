/*
 * Checks two ways OAuth settings are read. OAuthSettings.FromContext runs over a remoting proxy
 * that stands in for ActionContext and answers only Bm calls from a dictionary. An OAuthConnection
 * in REFRESH mode runs against a refresh script that throws. The proxy lets a test give an
 * operation's inputs by name without building a real context.
 */
using System.Collections.Generic;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    /// <summary>The OAuth settings an older operation reads from its inputs.</summary>
    public class OAuthSettingsTests
    {
        /// <summary>An operation's context that answers its inputs by name (Bm) and nothing else.</summary>
        private sealed class Inputs : RealProxy
        {
            private readonly Dictionary<string, string> values;

            public Inputs(Dictionary<string, string> values) : base(typeof(ActionContext))
            {
                this.values = values;
            }

            /// <summary>
            /// Every call on the transparent proxy lands here: Bm returns the dictionary's value
            /// for its first argument, while any other method, or a name not in the dictionary,
            /// returns null.
            /// </summary>
            public override IMessage Invoke(IMessage message)
            {
                IMethodCallMessage call = (IMethodCallMessage)message;
                string value = null;
                if (call.MethodName == "Bm")
                    values.TryGetValue((string)call.Args[0], out value);
                return new ReturnMessage(value, null, 0, call.LogicalCallContext, call);
            }
        }

        [Fact]
        public void TheProxyAuthenticationSchemeInputIsTaken()
        {
            Dictionary<string, string> values = new Dictionary<string, string> { { "proxy_authscheme", "NTLM" }, { "proxy_ssltype", "TUNNEL" } };
            // GetTransparentProxy gives an object typed as ActionContext whose calls are routed to
            // Invoke.
            OAuthSettings settings = OAuthSettings.FromContext((ActionContext)new Inputs(values).GetTransparentProxy());
            Assert.Equal("TUNNEL", settings.ProxySslType());
            // The proxy_authscheme input is read back through ProxyHeader.
            Assert.Equal("NTLM", settings.ProxyHeader());
        }

        [Fact]
        public void AFailedRefreshInRefreshModeIsReported()
        {
            // InitiateOAuth=REFRESH with a refresh token and no access token: the refresh script refuses.
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName());
            // A fresh temporary folder holds the two scripts that the Location setting points to.
            // The get script is empty, and the refresh script throws code 401 with the message the
            // test looks for.
            System.IO.Directory.CreateDirectory(folder);
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "GetOAuthAccessToken.mirorel"), "");
            System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "RefreshOAuthAccessToken.mirorel"), "<api:throw code=\"401\" desc=\"The refresh token has expired.\" />");
            ConnectionProperties properties = new ConnectionProperties();
            properties.Set("Location", folder);
            properties.Set("InitiateOAuth", "REFRESH");
            properties.Set("OAuthClientId", "client");
            properties.Set("OAuthClientSecret", "secret");
            properties.Set("OAuthRefreshToken", "refresh");
            properties.Set("OAuthSettingsLocation", "memory://refresh-mode");
            ConnectionSession session = new DefaultProviderConnection("test");
            session.Configure(properties);
            OAuthConnection oauth = new OAuthConnection(session, new ParameterBindingAccess(session, new MetadataConnection(session, null)));
            // Only a refresh token is set, so EnsureAuthenticated has to run the refresh and pass
            // on the script's description in its exception.
            System.Exception e = Assert.ThrowsAny<System.Exception>(() => oauth.EnsureAuthenticated());
            Assert.Contains("The refresh token has expired.", e.Message);
        }
    }
}

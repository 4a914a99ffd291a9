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
            OAuthSettings settings = OAuthSettings.FromContext((ActionContext)new Inputs(values).GetTransparentProxy());
            Assert.Equal("TUNNEL", settings.ProxySslType());
            Assert.Equal("NTLM", settings.ProxyHeader());
        }
    }
}

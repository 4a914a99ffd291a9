/*
 * Tests the auth command. With app-only authentication it sends exactly one client-credentials
 * POST to the token endpoint through the local server. Without a client id and secret it throws.
 * Rows collects each row the command emits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Twitter.Connector;
using Xunit;

namespace Twitter.Tests
{
    public class OAuthTests
    {
        private sealed class Rows : IRowReceiver
        {
            public readonly List<ExecutionContext2> All = new List<ExecutionContext2>();
            public void ReceiveRow(ExecutionContext2 row) { All.Add(row); }
        }

        [Fact]
        public void AppOnlyAuthGetsBearerTokenWithClientCredentials()
        {
            using (LocalTwitterServer server = new LocalTwitterServer(r => "{\"token_type\":\"bearer\",\"access_token\":\"AAAA%2FBBBB\"}"))
            {
                RecordAdapter input = new RecordAdapter();
                input.SetValue("oauth_client_id", "consumer-key");
                input.SetValue("oauth_client_secret", "consumer-secret");
                input.SetValue("use_app_only_authentication", "true");
                input.SetValue("proxy_server", "127.0.0.1");
                input.SetValue("proxy_port", server.Port.ToString());
                // Setting the thumbprint lets the command's TLS connection to the local server
                // succeed.
                input.SetValue("sslcert", server.Thumbprint);
                Rows rows = new Rows();

                new TwitterAuthCommand().Execute(new ContextWrapper(input, rows));

                LocalTwitterServer.Request request = server.Requests.Single();
                Assert.Equal("POST", request.Method);
                Assert.Equal("/oauth2/token", request.Target);
                // Basic credentials are key:secret, encoded as UTF-8 and then Base64.
                Assert.Equal("Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("consumer-key:consumer-secret")), request.Headers["Authorization"]);
                Assert.Equal("grant_type=client_credentials", request.Body);
                // The client-credentials token is handed back URL-decoded.
                Assert.Equal("AAAA/BBBB", rows.All.Single().GetValue("access_token"));
            }
        }

        [Fact]
        public void AuthWithoutClientCredentialsIsRefused()
        {
            ConnectorException ex = Assert.Throws<ConnectorException>(() => new TwitterAuthCommand().Execute(new ContextWrapper(new RecordAdapter(), new Rows())));
            // The message names both settings that are missing.
            Assert.Contains("OAuthClientId and OAuthClientSecret", ex.Message);
        }
    }
}

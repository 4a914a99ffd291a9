/*
 * Checks that an RSA-SHA1 OAuth signature verifies with the key that made it, over the base string
 * built again for the same request.
 */
using System;
using System.Data.CData.OAuthUtilities;
using System.Security.Cryptography;
using System.Text;
using ceo190K;
using Xunit;

namespace Exchange.Tests {
	public class OAuthTests {
		[Fact]
		public void RsaSha1SignsTheBaseStringWithThePrivateKey() {
			using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(1024)) {
				OAuthUtils oauth = new OAuthUtils(null);
				oauth.SetClientId("consumer");
				oauth.SetToken("token");
				oauth.SetTokenSecret("");
				oauth.SetSignatureMethod(OAuthUtils.RSA_SHA1);
				oauth.SetPrivateKey(rsa.ExportCspBlob(true));
				oauth.GetAuthorizationString("GET", "http://localhost/ews?a=1");

				ObjectList parameters = oauth.GetParams();
				int index = 0;
				while (oauth.GetParamName(index) != "oauth_signature") index++;
				byte[] signature = Convert.FromBase64String(oauth.GetParamValue(index));
				parameters.RemoveAt(index);
				byte[] baseString = Encoding.UTF8.GetBytes(oauth.GetSignatureBaseString("GET", "http://localhost/ews?a=1"));

				Assert.True(rsa.VerifyData(baseString, "SHA1", signature));
			}
		}
	}
}

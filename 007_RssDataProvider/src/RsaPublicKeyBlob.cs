/*
 * Reads e and then n from a caller-supplied SshBuffer and builds a public-only RSA key through
 * Initialize, reporting any read failure as the password error.
 */
using System;

namespace RssDataProvider
{
	internal sealed class RsaPublicKeyBlob : RsaKeyBase
	{
		public RsaPublicKeyBlob(SshBuffer buffer, string provider)
		{
			try
			{
				PublicExponent = new KeyInteger(1, buffer.pQ());
				Modulus = new KeyInteger(1, buffer.pQ());
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			Initialize(provider);
		}
	}
}

/*
 * Reads p, q, g and y in that order from a caller-supplied SshBuffer and builds a public-only DSA
 * key through Initialize.
 */
using System;

namespace RssDataProvider
{
	internal sealed class DsaPublicKeyBlob : DsaKeyBase
	{
		public DsaPublicKeyBlob(SshBuffer buffer, string provider)
		{
			try
			{
				PrimeP = new KeyInteger(1, buffer.pQ());
				PrimeQ = new KeyInteger(1, buffer.pQ());
				Generator = new KeyInteger(1, buffer.pQ());
				PublicValue = new KeyInteger(1, buffer.pQ());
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

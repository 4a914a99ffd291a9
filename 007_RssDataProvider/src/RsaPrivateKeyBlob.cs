/*
 * Reads an RSA private key from an SshBuffer in the order e, d, n, coefficient, q, p after one
 * leading read. Initialize then derives the two CRT exponents.
 */
using System;

namespace RssDataProvider
{
	internal sealed class RsaPrivateKeyBlob : RsaKeyBase
	{
		public RsaPrivateKeyBlob(byte[] data, string provider)
		{
			try
			{
				SshBuffer buffer = new SshBuffer(data);
				buffer.pL();
				PublicExponent = new KeyInteger(1, buffer.pj());
				PrivateExponent = new KeyInteger(1, buffer.pj());
				Modulus = new KeyInteger(1, buffer.pj());
				Coefficient = new KeyInteger(1, buffer.pj());
				// Prime2 is filled before Prime1 in this layout; Initialize keeps the coefficient
				// read here instead of computing it.
				Prime2 = new KeyInteger(1, buffer.pj());
				Prime1 = new KeyInteger(1, buffer.pj());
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

using System;

namespace RssDataProvider
{
	internal sealed class DsaPrivateKeyBlob : DsaKeyBase
	{
		/// <summary>
		/// Reads a DSA private key from an SshBuffer in the order p, g, q, y, x after two leading
		/// reads, then validates it through Initialize.
		/// </summary>
		public DsaPrivateKeyBlob(byte[] data, string provider)
		{
			SshBuffer buffer = new SshBuffer(data);
			try
			{
				buffer.pL();
				buffer.pL();
				PrimeP = new KeyInteger(1, buffer.pj());
				// g comes before q in this layout, unlike the DER parsers.
				Generator = new KeyInteger(1, buffer.pj());
				PrimeQ = new KeyInteger(1, buffer.pj());
				PublicValue = new KeyInteger(1, buffer.pj());
				PrivateValue = new KeyInteger(1, buffer.pj());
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

using System;

namespace RssDataProvider
{
	/// <summary>
	/// Despite the class name, this reads a public key. It takes the domain parameters from the
	/// algorithm element, then y from a BIT STRING.
	/// </summary>
	internal sealed class DsaPkcs8PrivateKey : DsaKeyBase
	{
		internal DsaPkcs8PrivateKey(byte[] data, string provider)
		{
			try
			{
				Asn1Writer reader = new Asn1Writer(data);
				Asn1Writer paramReader = reader;
				byte[] array = null;
				try
				{
					reader.o();
					array = reader.pE();
				}
				catch (Exception)
				{
					string text = "Error decoding key: password was incorrect.";
					throw new FtpException2(280, text);
				}
				if ((reader.h() & 0x10) == 16)
				{
					Asn1Writer algorithmReader = new Asn1Writer(array);
					string oid = algorithmReader.ph();
					paramReader = new Asn1Writer(algorithmReader.pE());
					array = paramReader.pE();
				}
				if ((paramReader.h() & 2) != 2)
				{
					string text = "Unknown ASN.1 format for DSA key.";
					throw new FtpException2(280, text);
				}
				PrimeP = new KeyInteger(1, array);
				PrimeQ = new KeyInteger(1, paramReader.pE());
				Generator = new KeyInteger(1, paramReader.pE());
				array = reader.pE();
				// The leading unused-bit count byte is stripped before the embedded INTEGER is
				// parsed.
				if ((reader.h() & 3) == 3)
				{
					int unusedBits = array[0];
					reader = new Asn1Writer(StringUtil.CopyRange(array, 1, array.Length - 1));
					array = reader.pE();
				}
				if ((reader.h() & 2) != 2)
				{
					string text = "Unknown ASN.1 format for DSA key.";
					throw new FtpException2(280, text);
				}
				PublicValue = new KeyInteger(1, array);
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

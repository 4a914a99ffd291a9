using System;

namespace RssDataProvider
{
	/// <summary>
	/// Parses a DER RSA private key, either bare or wrapped in a SEQUENCE with an algorithm
	/// identifier and an OCTET STRING.
	/// </summary>
	internal sealed class RsaEncryptedPrivateKey : RsaKeyBase
	{
		public RsaEncryptedPrivateKey(byte[] data, string provider)
		{
			Asn1Writer reader = new Asn1Writer(data);
			// The first failure is reported as a wrong password, because a bad decryption shows up
			// as an unreadable header.
			try
			{
				reader.o();
				reader.T();
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			byte[] array = reader.pE();
			// A SEQUENCE element here means the wrapped form. The algorithm element is skipped and
			// the inner OCTET STRING is opened as a fresh reader.
			if ((reader.h() & 0x10) == 16)
			{
				Asn1Writer algorithmReader = new Asn1Writer(array);
				string oid = algorithmReader.ph();
				algorithmReader.ps();
				array = reader.pE();
				if ((reader.h() & 4) == 4)
				{
					reader = new Asn1Writer(array);
					reader.o();
					int version = reader.T();
					array = reader.pE();
				}
			}
			// The next element must be an INTEGER, which is the modulus.
			if ((reader.h() & 2) != 2)
			{
				string text = "Unknown ASN.1 format for RSA key.";
				throw new FtpException2(280, text);
			}
			try
			{
				// The remaining integers must appear in this fixed order. Any short read surfaces
				// as the password error.
				Modulus = new KeyInteger(1, array);
				PublicExponent = new KeyInteger(1, reader.pE());
				PrivateExponent = new KeyInteger(1, reader.pE());
				Prime1 = new KeyInteger(1, reader.pE());
				Prime2 = new KeyInteger(1, reader.pE());
				Exponent1 = new KeyInteger(1, reader.pE());
				Exponent2 = new KeyInteger(1, reader.pE());
				Coefficient = new KeyInteger(1, reader.pE());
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

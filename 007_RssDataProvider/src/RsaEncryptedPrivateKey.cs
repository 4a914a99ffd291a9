/*
 * Parses a DER RSA private key into all eight RSA fields and passes them to Initialize. The key
 * may be a bare key sequence or one wrapped in an algorithm SEQUENCE and an OCTET STRING. With p
 * and q present, Initialize builds a CRT private key and a public key.
 */
using System;

namespace RssDataProvider
{
	internal sealed class RsaEncryptedPrivateKey : RsaKeyBase
	{
		public RsaEncryptedPrivateKey(byte[] data, string provider)
		{
			Asn1Writer reader = new Asn1Writer(data);
			try
			{
				reader.EnterSequence();
				reader.ReadInt();
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			byte[] array = reader.ReadContent();
			// A SEQUENCE after the version is the algorithm block. Its OID and parameters are
			// skipped, and the key is unwrapped from the following OCTET STRING, whose own version
			// is read past.
			if ((reader.GetTag() & 0x10) == 16)
			{
				Asn1Writer algorithmReader = new Asn1Writer(array);
				string oid = algorithmReader.ReadOid();
				algorithmReader.Skip();
				array = reader.ReadContent();
				if ((reader.GetTag() & 4) == 4)
				{
					reader = new Asn1Writer(array);
					reader.EnterSequence();
					int version = reader.ReadInt();
					array = reader.ReadContent();
				}
			}
			// Here the current element must be the modulus INTEGER; in the bare form it is the
			// first element after the version.
			if ((reader.GetTag() & 2) != 2)
			{
				string text = "Unknown ASN.1 format for RSA key.";
				throw new FtpException2(280, text);
			}
			try
			{
				// Fields follow the key's fixed order: n, e, d, p, q, the two CRT exponents and
				// then the coefficient.
				Modulus = new KeyInteger(1, array);
				PublicExponent = new KeyInteger(1, reader.ReadContent());
				PrivateExponent = new KeyInteger(1, reader.ReadContent());
				Prime1 = new KeyInteger(1, reader.ReadContent());
				Prime2 = new KeyInteger(1, reader.ReadContent());
				Exponent1 = new KeyInteger(1, reader.ReadContent());
				Exponent2 = new KeyInteger(1, reader.ReadContent());
				Coefficient = new KeyInteger(1, reader.ReadContent());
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

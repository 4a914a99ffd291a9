/*
 * Decodes a DER-encoded DSA private key into the DsaKeyBase fields, then calls Initialize to check
 * them and build the key objects. The domain parameters may sit inline as INTEGERs or inside an
 * algorithm SEQUENCE. The key integers may be bare or wrapped in an OCTET STRING. Any decoding
 * failure is reported as the same incorrect-password error.
 */
using System;

namespace RssDataProvider
{
	internal sealed class DsaEncryptedPrivateKey : DsaKeyBase
	{
		internal DsaEncryptedPrivateKey(byte[] data, string provider)
		{
			try
			{
				Asn1Writer reader = new Asn1Writer(data);
				// paramReader starts as the outer reader, so that without an algorithm block p, q
				// and g are read inline from the outer sequence.
				Asn1Writer paramReader = reader;
				int version;
				try
				{
					reader.EnterSequence();
					version = reader.ReadInt();
				}
				catch (Exception)
				{
					string text = "Error decoding key: password was incorrect.";
					throw new FtpException2(280, text);
				}
				byte[] array = reader.ReadContent();
				// A SEQUENCE after the version is the algorithm block: its OID is read and not
				// checked, and p, q and g come from the nested parameter sequence.
				if ((reader.GetTag() & 0x10) == 16)
				{
					Asn1Writer algorithmReader = new Asn1Writer(array);
					string oid = algorithmReader.ReadOid();
					paramReader = new Asn1Writer(algorithmReader.ReadContent());
					array = paramReader.ReadContent();
				}
				if ((paramReader.GetTag() & 2) != 2)
				{
					string text = "Unknown ASN.1 format for DSA key.";
					throw new FtpException2(280, text);
				}
				PrimeP = new KeyInteger(1, array);
				PrimeQ = new KeyInteger(1, paramReader.ReadContent());
				Generator = new KeyInteger(1, paramReader.ReadContent());
				array = reader.ReadContent();
				// An OCTET STRING here wraps the key integers, so reading moves into its content.
				if ((reader.GetTag() & 4) == 4)
				{
					reader = new Asn1Writer(array);
					array = reader.ReadContent();
				}
				if ((reader.GetTag() & 2) != 2)
				{
					string text = "Unknown ASN.1 format for DSA key.";
					throw new FtpException2(280, text);
				}
				// If another element follows, the INTEGER just read is y and the next one is x;
				// otherwise that INTEGER is x alone.
				if (reader.HasMore())
				{
					PublicValue = new KeyInteger(1, array);
					array = reader.ReadContent();
					if ((reader.GetTag() & 2) != 2)
					{
						string text = "Unknown ASN.1 format for DSA key.";
						throw new FtpException2(280, text);
					}
				}
				PrivateValue = new KeyInteger(1, array);
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			// Initialize runs outside the catch, so its own validation messages are not replaced
			// by the password error.
			Initialize(provider);
		}
	}
}

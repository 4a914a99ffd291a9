/*
 * Decodes a DER structure of DSA domain parameters followed by the public value y, optionally
 * wrapped in a BIT STRING, and passes the result to Initialize. Only PublicValue is set here, so
 * the object ends up with a public key and no private key.
 */
using System;

namespace RssDataProvider
{
	internal sealed class DsaPkcs8PrivateKey : DsaKeyBase
	{
		internal DsaPkcs8PrivateKey(byte[] data, string provider)
		{
			try
			{
				Asn1Writer reader = new Asn1Writer(data);
				// Without an algorithm block, p, q and g are read inline from the outer reader.
				Asn1Writer paramReader = reader;
				byte[] array = null;
				try
				{
					reader.EnterSequence();
					array = reader.ReadContent();
				}
				catch (Exception)
				{
					string text = "Error decoding key: password was incorrect.";
					throw new FtpException2(280, text);
				}
				// A SEQUENCE is the algorithm block: its OID is read and not checked, and the
				// parameters come from the nested sequence.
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
				// For a BIT STRING, the first content byte is the unused-bit count, and the rest
				// is parsed again as DER to reach the INTEGER y. For example, content 00 02 01 05
				// drops the 00 and reads INTEGER 5.
				if ((reader.GetTag() & 3) == 3)
				{
					int unusedBits = array[0];
					reader = new Asn1Writer(StringUtil.CopyRange(array, 1, array.Length - 1));
					array = reader.ReadContent();
				}
				if ((reader.GetTag() & 2) != 2)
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

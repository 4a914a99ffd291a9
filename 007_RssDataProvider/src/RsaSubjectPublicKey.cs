/*
 * Parses a DER RSA public key and builds a public-only key through Initialize. The input may be a
 * bare SEQUENCE of n and e, or an algorithm SEQUENCE followed by a BIT STRING that wraps such a
 * SEQUENCE.
 */
using System;

namespace RssDataProvider
{
	internal sealed class RsaSubjectPublicKey : RsaKeyBase
	{
		public RsaSubjectPublicKey(byte[] data, string provider)
		{
			Asn1Writer reader = new Asn1Writer(data);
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
			if ((reader.GetTag() & 0x10) == 16)
			{
				Asn1Writer algorithmReader = new Asn1Writer(array);
				string oid = algorithmReader.ReadOid();
				// The algorithm OID and its parameters are skipped without checking.
				algorithmReader.Skip();
				array = reader.ReadContent();
			}
			// The first BIT STRING byte is the unused-bit count and is dropped. The remainder is
			// parsed as the inner SEQUENCE, whose first INTEGER is n.
			if ((reader.GetTag() & 3) == 3)
			{
				int unusedBits = array[0];
				reader = new Asn1Writer(StringUtil.CopyRange(array, 1, array.Length - 1));
				reader.EnterSequence();
				array = reader.ReadContent();
			}
			// Without a wrapper, the element read first must already be the INTEGER n.
			if ((reader.GetTag() & 2) != 2)
			{
				string text = "Unknown ASN.1 format for RSA key.";
				throw new FtpException2(280, text);
			}
			try
			{
				Modulus = new KeyInteger(1, array);
				PublicExponent = new KeyInteger(1, reader.ReadContent());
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

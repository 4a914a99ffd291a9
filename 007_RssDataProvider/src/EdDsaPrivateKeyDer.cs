/*
 * Parses a DER EdDSA private key: a version, an algorithm SEQUENCE with the curve OID, an element
 * wrapping the private bytes, and optional trailing elements. A primitive context-specific [1]
 * element among those supplies the public key.
 */
using System;

namespace RssDataProvider
{
	internal sealed class EdDsaPrivateKeyDer : EdDsaKeyBase
	{
		public EdDsaPrivateKeyDer(byte[] data, string provider)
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
			// An unrecognised OID leaves curve at -1, and EdwardsCurve then rejects it during
			// Initialize.
			int curve = -1;
			byte[] privateKey = null;
			byte[] publicKey = null;
			byte[] element = reader.ReadContent();
			if ((reader.GetTag() & 0x10) == 16)
			{
				Asn1Writer innerReader = new Asn1Writer(element);
				string oid = innerReader.ReadOid();
				if (oid == "1.3.101.112")
				{
					curve = 3;
				}
				else if (oid == "1.3.101.113")
				{
					curve = 4;
				}
				element = reader.ReadContent();
				innerReader = new Asn1Writer(element);
				// The private key is the content of the element nested inside the outer octet
				// string.
				privateKey = innerReader.ReadContent();
				while (!reader.IsAtEnd())
				{
					element = reader.ReadContent();
					// Tag bits 0x81 with the constructed bit clear mark a primitive context [1]
					// element; if several match, the last one wins.
					if ((reader.GetTag() & 0x20) != 32 && (reader.GetTag() & 0x81) == 129)
					{
						publicKey = element;
					}
				}
			}
			// A missing algorithm SEQUENCE leaves privateKey null and ends here.
			if (privateKey == null)
			{
				throw new FtpException2(280, "Unknown ASN.1 format for EdDSA key.");
			}
			CurveId = curve;
			PublicKeyBytes = publicKey;
			PrivateKeyBytes = privateKey;
			CurveName = "";
			Initialize(provider);
		}
	}
}

using System;

namespace RssDataProvider
{
	internal sealed class EcPrivateKeyPkcs8 : EcPrivateKeyDer
	{
		/// <summary>
		/// Unwraps a PKCS#8-style EC private key. After the version it reads the algorithm SEQUENCE
		/// and takes the curve from a named OID or from explicit parameters. It then hands the
		/// inner private-key bytes to ParseEcKey with that OID as the fallback.
		/// </summary>
		public EcPrivateKeyPkcs8(byte[] data, string provider)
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
			// If the element after the version is not a SEQUENCE, nothing more is parsed and
			// Initialize is never called, so no key objects are built.
			if ((reader.GetTag() & 0x10) == 16)
			{
				Asn1Writer algorithmReader = new Asn1Writer(array);
				// The first OID, the algorithm identifier, is read and not checked.
				algorithmReader.ReadOid();
				string curveOid = null;
				if ((algorithmReader.PeekTag() & 0x10) == 16)
				{
					EcDomainParameters curveParameters = EcPrivateKeyDer.ParseCurveParameters(algorithmReader.ReadContent());
					curveOid = EcCurveUtilities.f(GetCurveSize(curveParameters));
				}
				else
				{
					curveOid = algorithmReader.ReadOid();
				}
				array = reader.ReadContent();
				ParseEcKey(array, provider, curveOid);
			}
		}
	}
}

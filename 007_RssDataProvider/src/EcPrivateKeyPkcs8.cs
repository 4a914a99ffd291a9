using System;

namespace RssDataProvider
{
	/// <summary>
	/// PKCS#8 wrapper. The curve comes from the algorithm identifier and the inner key is handed to
	/// ParseEcKey.
	/// </summary>
	internal sealed class EcPrivateKeyPkcs8 : EcPrivateKeyDer
	{
		public EcPrivateKeyPkcs8(byte[] data, string provider)
		{
			Asn1Writer reader = new Asn1Writer(data);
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
			// If the second element is not a SEQUENCE, nothing is parsed and no key is built.
			if ((reader.h() & 0x10) == 16)
			{
				Asn1Writer algorithmReader = new Asn1Writer(array);
				algorithmReader.ph();
				string curveOid = null;
				if ((algorithmReader.po() & 0x10) == 16)
				{
					EcDomainParameters curveParameters = EcPrivateKeyDer.ParseCurveParameters(algorithmReader.pE());
					curveOid = EcCurveUtilities.f(GetCurveSize(curveParameters));
				}
				else
				{
					curveOid = algorithmReader.ph();
				}
				array = reader.pE();
				ParseEcKey(array, provider, curveOid);
			}
		}
	}
}

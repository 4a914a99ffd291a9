/*
 * Parses a DER public-key structure for EC. The algorithm SEQUENCE must start with the
 * id-ecPublicKey OID, followed by a named-curve OID or explicit parameters. The BIT STRING after
 * it is decoded as the public point, and Initialize then builds a public-only key.
 */
using System;

namespace RssDataProvider
{
	internal sealed class EcPublicKeyDer : EcKeyBase
	{
		public EcPublicKeyDer(byte[] data, string provider)
		{
			Asn1Writer reader = new Asn1Writer(data);
			try
			{
				reader.EnterSequence();
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			Asn1Writer algorithmReader = reader.ReadNested();
			if (!"1.2.840.10045.2.1".Equals(algorithmReader.ReadOid()))
			{
				throw new FtpException2(280, "Unknown EC public key format.");
			}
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
			// The point is decoded against curveOid, so the curve must be resolved before this
			// call.
			SetPublicPoint(reader.ReadBitString(), curveOid);
			CurveIdentifier = EcCurveUtilities.T(curveOid);
			Initialize(provider);
		}
	}
}

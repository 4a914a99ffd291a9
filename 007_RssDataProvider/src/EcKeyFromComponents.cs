/*
 * Builds an EC key from a curve OID, a public point and a private scalar, resolving the OID to a
 * curve identifier before Initialize. publicPoint must not be null.
 */
namespace RssDataProvider
{
	internal sealed class EcKeyFromComponents : EcKeyBase
	{
		public EcKeyFromComponents(string curveOid, EcPoint publicPoint, KeyInteger privateScalar, string provider)
		{
			CurveIdentifier = EcCurveUtilities.T(curveOid);
			PublicX = publicPoint.GetX();
			PublicY = publicPoint.GetY();
			PrivateScalar = privateScalar;
			Initialize(provider);
		}
	}
}

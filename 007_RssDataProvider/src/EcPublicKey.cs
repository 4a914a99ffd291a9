/*
 * Holds a public EC key as the point, the domain parameters and the curve OID. EncodeToBytes
 * writes the uncompressed point and the OID through SshEcPublicKeyEncoder. Equals compares both
 * coordinates and the OID but not the parameters.
 */
using System;

namespace RssDataProvider
{
	internal sealed class EcPublicKey : IEcPublicKey, IPublicKey, IEncodableKey, ICurveKey
	{
		private EcPoint publicPoint;

		private EcDomainParameters curveParameters;

		private string curveOid;

		public EcPublicKey(KeyInteger x, KeyInteger y, EcDomainParameters parameters, string oid)
		{
			publicPoint = new EcPoint(x, y);
			curveParameters = parameters;
			curveOid = oid;
		}

		public EcPoint GetPublicPoint()
		{
			return publicPoint;
		}

		public byte[] EncodeToBytes()
		{
			// The OID yields the curve bits, which fix the padded width of each coordinate in the
			// point encoding.
			int curveBits = EcCurveUtilities.T(curveOid);
			byte[] point = EcKeyBase.EncodePoint(publicPoint.GetX().ToByteArray(), publicPoint.GetY().ToByteArray(), curveBits);
			SshEcPublicKeyEncoder encoder = new SshEcPublicKeyEncoder();
			encoder.n = curveOid;
			encoder.X = point;
			byte[] array = encoder.Kv();
			return array;
		}

		public EcDomainParameters GetCurve()
		{
			return curveParameters;
		}

		/// <summary>
		/// Non-EcPublicKey objects are never equal. curveOid must be non-null for the comparison to
		/// run.
		/// </summary>
		public override bool Equals(object obj)
		{
			EcPublicKey other;
			bool result;
			if (obj is EcPublicKey candidate)
			{
				other = candidate;
				result = (publicPoint.GetX().Equals(other.publicPoint.GetX()) && publicPoint.GetY().Equals(other.publicPoint.GetY()) && curveOid.Equals(other.curveOid));
			}
			else
			{
				result = false;
			}
			return result;
		}
	}
}

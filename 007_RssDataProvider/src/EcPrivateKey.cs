/*
 * Holds a private EC key as the public coordinates, private scalar, domain parameters and curve
 * OID that EcKeyBase.Initialize gives it. EncodeToBytes packs these values into an
 * SshEcPrivateKeyEncoder and returns its output.
 */
namespace RssDataProvider
{
	internal sealed class EcPrivateKey : global::EcKeyBase, IPrivateKey, IEncodableKey, ICurveKey
	{
		private EcDomainParameters curveParameters;

		private string curveOid;

		protected internal KeyInteger PublicX = null;

		protected internal KeyInteger PublicY = null;

		protected internal KeyInteger PrivateScalar = null;

		/// <summary>
		/// The arguments are X, Y and then the scalar, matching the call in EcKeyBase.Initialize.
		/// </summary>
		public EcPrivateKey(KeyInteger first, KeyInteger second, KeyInteger third, EcDomainParameters parameters, string oid)
		{
			PublicX = first;
			PublicY = second;
			PrivateScalar = third;
			curveParameters = parameters;
			curveOid = oid;
		}

		public KeyInteger GetPublicX()
		{
			return PublicX;
		}

		public byte[] EncodeToBytes()
		{
			// PublicX and PublicY must be set, or this throws. X is used as ToByteArray returns
			// it, while Y and the scalar go through KeyComponents.D with the curve's size.
			byte[] array = PublicX.ToByteArray();
			int curveBits = EcCurveUtilities.T(curveOid);
			SshEcPrivateKeyEncoder encoder = new SshEcPrivateKeyEncoder();
			encoder.I = new KeyComponents();
			encoder.I.B = curveBits;
			encoder.I.q = array;
			encoder.I.F = KeyComponents.D(PublicY.ToByteArray(), EcCurveUtilities.Q(curveBits));
			encoder.I.S = KeyComponents.D(PrivateScalar.ToByteArray(), EcCurveUtilities.Q(curveBits));
			byte[] array2 = encoder.Kv();
			return array2;
		}

		public EcDomainParameters GetCurve()
		{
			return curveParameters;
		}
	}
}

/*
 * Holds a private EdDSA key as raw private and public bytes, a curve name and a curve.
 * EncodeToBytes hands the curve OID and both arrays to SshEdPrivateKeyEncoder. GetLength returns
 * the private key's byte count, or 0 when it is absent.
 */
namespace RssDataProvider
{
	internal sealed class EdDsaPrivateKey : IPrivateKey, IEncodableKey
	{
		private byte[] privateKeyBytes;

		private byte[] publicKeyBytes;

		private string curveName;

		private EdwardsCurve curve;

		public EdDsaPrivateKey(byte[] privateKey, byte[] publicKey, string name, EdwardsCurve edCurve)
		{
			curve = edCurve;
			privateKeyBytes = privateKey;
			publicKeyBytes = publicKey;
			curveName = name;
		}

		public int GetLength()
		{
			return (privateKeyBytes == null) ? 0 : privateKeyBytes.Length;
		}

		public byte[] EncodeToBytes()
		{
			SshEdPrivateKeyEncoder encoder = new SshEdPrivateKeyEncoder();
			encoder.K = EdDsaKeyBase.CurveOid(curve.GetCurveId());
			encoder.D = privateKeyBytes;
			// publicKeyBytes may be null, for example when the DER form carried no [1] element.
			encoder.o = publicKeyBytes;
			return encoder.Kv();
		}

		public byte[] GetPrivateKeyBytes()
		{
			return privateKeyBytes;
		}

		public EdwardsCurve GetEdCurve()
		{
			return curve;
		}
	}
}

/*
 * Holds a public EdDSA key as raw bytes and a curve. EncodeToBytes passes the curve OID and the
 * bytes to SshEdPublicKeyEncoder. Equals compares only the byte contents, so equal bytes on
 * different curves compare equal.
 */
namespace RssDataProvider
{
	internal sealed class EdDsaPublicKey : IPublicKey, IEncodableKey
	{
		private byte[] keyBytes;

		private EdwardsCurve curve;

		public EdDsaPublicKey(byte[] bytes, EdwardsCurve edCurve)
		{
			curve = edCurve;
			keyBytes = bytes;
		}

		/// <summary>
		/// Returns a byte count, which EdDsaKeyBase.GetKeySize reports as the key size.
		/// </summary>
		public int GetLength()
		{
			return (keyBytes == null) ? 0 : keyBytes.Length;
		}

		public byte[] EncodeToBytes()
		{
			SshEdPublicKeyEncoder encoder = new SshEdPublicKeyEncoder();
			encoder.V = EdDsaKeyBase.CurveOid(curve.GetCurveId());
			encoder.x = keyBytes;
			return encoder.Kv();
		}

		public EdwardsCurve GetEdCurve()
		{
			return curve;
		}

		public byte[] GetPublicKeyBytes()
		{
			return keyBytes;
		}

		public override bool Equals(object obj)
		{
			EdDsaPublicKey other;
			bool result;
			if (obj is EdDsaPublicKey candidate)
			{
				other = candidate;
				result = ByteBufferWriter.BytesEqual(GetPublicKeyBytes(), other.GetPublicKeyBytes());
			}
			else
			{
				result = false;
			}
			return result;
		}
	}
}

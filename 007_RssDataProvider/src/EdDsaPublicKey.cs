namespace RssDataProvider
{
	/// <summary>
	/// Raw EdDSA public key bytes tagged with their curve.
	/// </summary>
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
		/// The length is measured in bytes, and 0 is returned when there are no key bytes.
		/// </summary>
		public int GetLength()
		{
			int result = (keyBytes == null) ? 0 : keyBytes.Length;
			return result;
		}

		public byte[] EncodeToBytes()
		{
			SshEdPublicKeyEncoder encoder = new SshEdPublicKeyEncoder();
			encoder.V = EdDsaKeyBase.CurveOid(curve.GetCurveId());
			encoder.x = keyBytes;
			byte[] result = encoder.Kv();
			return result;
		}

		public EdwardsCurve GetEdCurve()
		{
			EdwardsCurve result = curve;
			return result;
		}

		public byte[] GetPublicKeyBytes()
		{
			byte[] result = keyBytes;
			return result;
		}

		/// <summary>
		/// Equality compares the key bytes only, so the curve is not part of it.
		/// </summary>
		public override bool Equals(object obj)
		{
			EdDsaPublicKey other;
			bool result;
			if (obj is EdDsaPublicKey candidate)
			{
				other = candidate;
				result = ByteBufferWriter.L(GetPublicKeyBytes(), other.GetPublicKeyBytes());
			}
			else
			{
				result = false;
			}
			return result;
		}
	}
}

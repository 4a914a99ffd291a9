/*
 * Holds an EdDSA key as raw public and private byte arrays plus a curve id and name. Initialize
 * requires at least one array, sets the algorithm id, validates the curve through EdwardsCurve and
 * wraps the arrays in EdDsaPublicKey and EdDsaPrivateKey. CurveOid maps the two accepted curve ids
 * to their OIDs.
 */
using System;

namespace RssDataProvider
{
	internal class EdDsaKeyBase : AsymmetricKeyBase
	{
		public int CurveId;

		public byte[] PublicKeyBytes;

		public byte[] PrivateKeyBytes;

		public string CurveName;

		public EdDsaKeyBase()
		{
		}

		public EdDsaKeyBase(int curve, byte[] publicKey, byte[] privateKey, string curveName, string provider)
		{
			CurveId = curve;
			PublicKeyBytes = publicKey;
			PrivateKeyBytes = privateKey;
			CurveName = curveName;
			Initialize(provider);
		}

		/// <summary>
		/// Reports a byte length, not bits: the public key's length first, then the private key's,
		/// else 0.
		/// </summary>
		public override int GetKeySize()
		{
			int result;
			if (PublicKey != null)
			{
				result = ((EdDsaPublicKey)PublicKey).GetLength();
			}
			else if (PrivateKey != null)
			{
				result = ((EdDsaPrivateKey)PrivateKey).GetLength();
			}
			else
			{
				result = 0;
			}
			return result;
		}

		/// <summary>
		/// Unlike the other bases, this sets the algorithm id here rather than in the constructor,
		/// so an object whose Initialize never ran keeps 0.
		/// </summary>
		public void Initialize(string provider)
		{
			if (PrivateKeyBytes == null && PublicKeyBytes == null)
			{
				throw new FtpException2("EdDsa key data contained no public or private values.");
			}
			AlgorithmId = 4;
			// EdwardsCurve is constructed before the try, so an invalid curve id keeps its own
			// error message.
			EdwardsCurve curve = new EdwardsCurve(CurveId);
			try
			{
				if (PublicKeyBytes != null)
				{
					PublicKey = new EdDsaPublicKey(PublicKeyBytes, curve);
				}
				if (PrivateKeyBytes != null)
				{
					PrivateKey = new EdDsaPrivateKey(PrivateKeyBytes, PublicKeyBytes, CurveName, curve);
				}
			}
			catch (Exception)
			{
				throw new FtpException2(280, "Could not validate EdDSA key data.");
			}
		}

		/// <summary>
		/// 3 gives the Ed25519 OID and 4 the Ed448 OID; any other id gives an empty string.
		/// </summary>
		public static string CurveOid(int curveId)
		{
			string result;
			if (curveId == 3)
			{
				result = "1.3.101.112";
			}
			else if (curveId == 4)
			{
				result = "1.3.101.113";
			}
			else
			{
				result = "";
			}
			return result;
		}
	}
}

/*
 * Holds the public and private key objects and the algorithm id shared by the RSA, DSA, EC and
 * EdDSA key bases. It also offers a helper that obtains a KeyProvider by algorithm name, either
 * with or without a provider name.
 */
using System.Security.Cryptography;

namespace RssDataProvider
{
	internal abstract class AsymmetricKeyBase
	{
		protected internal IPrivateKey PrivateKey = null;

		protected internal IPublicKey PublicKey = null;

		protected internal int AlgorithmId = 0;

		protected AsymmetricKeyBase()
		{
		}

		public abstract int GetKeySize();

		public IPrivateKey GetPrivateKey()
		{
			return PrivateKey;
		}

		public IPublicKey GetPublicKey()
		{
			return PublicKey;
		}

		public int GetAlgorithmId()
		{
			return AlgorithmId;
		}

		protected internal static KeyProvider CreateKeyFactory(string kty, string provider)
		{
			KeyProvider result;
			// A null or empty provider name falls back to the single-argument factory call.
			if (provider != null && provider.Length > 0)
			{
				result = KeyProvider.b(kty, provider);
			}
			else
			{
				result = KeyProvider.r(kty);
			}
			return result;
		}
	}
}

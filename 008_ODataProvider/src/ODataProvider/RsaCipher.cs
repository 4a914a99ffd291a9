/*
 * Wraps an RSA AsymmetricAlgorithm and sends each call either to RSACryptoServiceProvider or, for
 * any other instance, to IRsaKeyCipher. The key size given at construction is used only when
 * ResetAlgorithm replaces a provider instance.
 */
using System.Security.Cryptography;

namespace ODataProvider
{
	internal sealed class RsaCipher
	{
		internal RsaCipher(AsymmetricAlgorithm obj, int num)
		{
			algorithm = obj;
			keySize = num;
		}

		public int GetKeySize()
		{
			try
			{
				return CryptoFactory.GetKeySize(algorithm);
			}
			catch (CryptographicException innerException)
			{
				throw new DirectoryException(innerException);
			}
		}

		public void ResetAlgorithm()
		{
			var flag = algorithm is RSACryptoServiceProvider;
			if (flag)
			{
				// The new provider replaces the old object along with any key imported into it;
				// other instances go through IRsaKeyCipher.a() instead.
				algorithm = new RSACryptoServiceProvider(keySize);
                return;
			}
			((IRsaKeyCipher)algorithm).a();
		}

		public void LoadParameters(RSAParameters param)
		{
			var flag = algorithm is RSACryptoServiceProvider;
			if (flag)
			{
				((RSACryptoServiceProvider)algorithm).ImportParameters(param);
				return;
			}
			((IRsaKeyCipher)algorithm).ImportParameters(param);
		}

		public byte[] SignHash2(byte[] amt, string hashAlgorithm, bool special, int saltLength)
		{
			var flag = algorithm is RSACryptoServiceProvider;
			byte[] result;
			if (flag)
			{
				flag = special;
				if (flag)
				{
					// PSS is refused for RSACryptoServiceProvider with DirectoryException 101;
					// only the IRsaKeyCipher path receives special and saltLength.
					throw new DirectoryException(101, "Not supported.");
				}
				result = ((RSACryptoServiceProvider)algorithm).SignHash(amt, hashAlgorithm);
			}
			else
			{
				result = ((IRsaKeyCipher)algorithm).q(amt, hashAlgorithm, special, hashAlgorithm, saltLength);
			}
			return result;
		}

		private int keySize;
		private AsymmetricAlgorithm algorithm = null;
	}
}

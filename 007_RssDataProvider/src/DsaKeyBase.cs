/*
 * Stores the DSA domain parameters p, q and g, the public value y and the private value x. Each
 * format subclass fills these fields and then calls Initialize, which checks them and builds the
 * provider key objects.
 */
using System;

namespace RssDataProvider
{
	internal class DsaKeyBase : AsymmetricKeyBase
	{
		public KeyInteger PrivateValue = null;

		public KeyInteger PrimeP = null;

		public KeyInteger PrimeQ = null;

		public KeyInteger Generator = null;

		public KeyInteger PublicValue = null;

		public DsaKeyBase()
		{
			AlgorithmId = 2;
		}

		public void Initialize(string provider)
		{
			// p, q and g are all required, and at least one of y or x must be present.
			if (PrimeP == null || PrimeQ == null || Generator == null)
			{
				string text = "DSA key data is missing one or more parameters.";
				throw new FtpException2(280, text);
			}
			if (PublicValue == null && PrivateValue == null)
			{
				string text = "DSA key data contained no public or private values.";
				throw new FtpException2(280, text);
			}
			// When only x is known, y is derived as g^x mod p. For example, p=23, g=5 and x=6 give
			// y=5^6 mod 23=8.
			if (PublicValue == null)
			{
				PublicValue = Generator.ModPow(PrivateValue, PrimeP);
			}
			// Any failure from the provider is reported as a generic validation error.
			try
			{
				KeyProvider keyFactory = AsymmetricKeyBase.CreateKeyFactory("DSA", provider);
				if (PublicValue != null)
				{
					PublicKey = keyFactory.Kl(new DsaPublicKeyParameters(PublicValue, PrimeP, PrimeQ, Generator));
				}
				if (PrivateValue != null)
				{
					PrivateKey = keyFactory.Kn(new DsaPrivateKeyParameters(PrivateValue, PrimeP, PrimeQ, Generator));
				}
			}
			catch (Exception)
			{
				string text = "Could not validate DSA key data.";
				throw new FtpException2(280, text);
			}
		}

		/// <summary>
		/// Returns the bit length of p, or 0 before p is set.
		/// </summary>
		public override int GetKeySize()
		{
			return (PrimeP != null) ? PrimeP.GetBitLength() : 0;
		}
	}
}

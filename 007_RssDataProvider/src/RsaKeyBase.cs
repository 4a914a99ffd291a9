/*
 * Holds the RSA modulus, exponents, primes, CRT exponents and coefficient that the format
 * subclasses fill. Initialize checks these fields and builds the public key from n and e. It
 * builds the private key in CRT form when e, p and q are known, filling in any missing CRT values,
 * and otherwise from n and d alone.
 */
using System;

namespace RssDataProvider
{
	internal class RsaKeyBase : AsymmetricKeyBase
	{
		public KeyInteger Modulus = null;

		public KeyInteger PublicExponent = null;

		public KeyInteger PrivateExponent = null;

		public KeyInteger Prime1 = null;

		public KeyInteger Prime2 = null;

		public KeyInteger Exponent1 = null;

		public KeyInteger Exponent2 = null;

		public KeyInteger Coefficient = null;

		public RsaKeyBase()
		{
			AlgorithmId = 1;
		}

		public void Initialize(string provider)
		{
			// A modulus is required, plus at least one of e or d.
			if (Modulus == null)
			{
				string text = "RSA key data contained no modulus.";
				throw new FtpException2(280, text);
			}
			if (PublicExponent == null && PrivateExponent == null)
			{
				string text = "RSA key data contained no public or private values.";
				throw new FtpException2(280, text);
			}
			try
			{
				KeyProvider keyFactory = AsymmetricKeyBase.CreateKeyFactory("RSA", provider);
				if (PublicExponent != null)
				{
					PublicKey = keyFactory.Kl(new RsaPublicKeyParameters(Modulus, PublicExponent));
				}
				if (PrivateExponent != null)
				{
					// CRT form needs e, p and q; without them only n and d are used.
					if (PublicExponent != null && Prime1 != null && Prime2 != null)
					{
						if (Exponent1 == null)
						{
							// Missing CRT exponents are d reduced modulo p minus dmv and q minus
							// dmv.
							Exponent1 = PrivateExponent.Mod(Prime1.Subtract(KeyInteger.dmv));
						}
						if (Exponent2 == null)
						{
							Exponent2 = PrivateExponent.Mod(Prime2.Subtract(KeyInteger.dmv));
						}
						if (Coefficient == null)
						{
							// The coefficient is q's inverse modulo p; for p=61 and q=53 it is 38,
							// since 53·38 = 2014 = 33·61 + 1.
							Coefficient = Prime2.ModInverse(Prime1);
						}
						PrivateKey = keyFactory.Kn(new RsaPrivateKeyCrt(Modulus, PublicExponent, PrivateExponent, Prime1, Prime2, Exponent1, Exponent2, Coefficient));
					}
					else
					{
						PrivateKey = keyFactory.Kn(new RsaPrivateKeyBasic(Modulus, PrivateExponent));
					}
				}
			}
			catch (Exception)
			{
				// Any provider or arithmetic failure is reported as a generic validation error.
				string text = "Could not validate RSA key data.";
				throw new FtpException2(280, text);
			}
		}

		/// <summary>
		/// Returns the bit length of the modulus, or 0 before it is set.
		/// </summary>
		public override int GetKeySize()
		{
			return (Modulus != null) ? Modulus.GetBitLength() : 0;
		}
	}
}

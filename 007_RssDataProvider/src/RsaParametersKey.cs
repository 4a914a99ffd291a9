/*
 * Builds an RSA key from a .NET RSAParameters structure by converting each non-empty Exponent,
 * Modulus, D, P, Q and InverseQ array. DP and DQ are not read, so Initialize recomputes both CRT
 * exponents whenever e, d, P and Q are present. A missing modulus, or missing both exponents,
 * fails in Initialize.
 */
using System;
using System.Security.Cryptography;

namespace RssDataProvider
{
	internal sealed class RsaParametersKey : RsaKeyBase
	{
		public RsaParametersKey(RSAParameters rsaParameters, string provider)
		{
			try
			{
				if (rsaParameters.Exponent != null && rsaParameters.Exponent.Length > 0)
				{
					PublicExponent = new KeyInteger(1, rsaParameters.Exponent);
				}
				if (rsaParameters.Modulus != null && rsaParameters.Modulus.Length > 0)
				{
					Modulus = new KeyInteger(1, rsaParameters.Modulus);
				}
				if (rsaParameters.D != null && rsaParameters.D.Length > 0)
				{
					PrivateExponent = new KeyInteger(1, rsaParameters.D);
				}
				if (rsaParameters.P != null && rsaParameters.P.Length > 0)
				{
					// P maps to Prime1 and Q to Prime2, so InverseQ lines up with the coefficient
					// Initialize would compute as q's inverse modulo p.
					Prime1 = new KeyInteger(1, rsaParameters.P);
				}
				if (rsaParameters.Q != null && rsaParameters.Q.Length > 0)
				{
					Prime2 = new KeyInteger(1, rsaParameters.Q);
				}
				if (rsaParameters.InverseQ != null && rsaParameters.InverseQ.Length > 0)
				{
					Coefficient = new KeyInteger(1, rsaParameters.InverseQ);
				}
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			Initialize(provider);
		}
	}
}

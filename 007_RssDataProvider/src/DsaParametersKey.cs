/*
 * Builds a DSA key from a .NET DSAParameters structure. Each non-empty P, Q, G, Y and X array is
 * converted to a KeyInteger, and null or empty arrays leave their field null. Initialize then
 * rejects a missing p, q or g, or the absence of both y and x, and derives y from x when needed.
 */
using System;
using System.Security.Cryptography;

namespace RssDataProvider
{
	internal sealed class DsaParametersKey : DsaKeyBase
	{
		public DsaParametersKey(DSAParameters dsaParameters, string provider)
		{
			try
			{
				if (dsaParameters.P != null && dsaParameters.P.Length > 0)
				{
					PrimeP = new KeyInteger(1, dsaParameters.P);
				}
				if (dsaParameters.Q != null && dsaParameters.Q.Length > 0)
				{
					PrimeQ = new KeyInteger(1, dsaParameters.Q);
				}
				if (dsaParameters.G != null && dsaParameters.G.Length > 0)
				{
					Generator = new KeyInteger(1, dsaParameters.G);
				}
				if (dsaParameters.Y != null && dsaParameters.Y.Length > 0)
				{
					PublicValue = new KeyInteger(1, dsaParameters.Y);
				}
				if (dsaParameters.X != null && dsaParameters.X.Length > 0)
				{
					PrivateValue = new KeyInteger(1, dsaParameters.X);
				}
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			// Initialize is outside the try, so its own error messages reach the caller unchanged.
			Initialize(provider);
		}
	}
}

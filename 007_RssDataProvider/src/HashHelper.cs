/*
 * Checks a hash algorithm name and passes it, upper-cased, with the input bytes to
 * ByteStringDecoder.a, returning that result. Names starting with "MD" are refused with a FIPS
 * message when CryptoSettings.p is set.
 */
using RssDataProvider;
using System;
using System.Security.Cryptography;

namespace RssDataProvider
{
    internal sealed class HashHelper
    {
        public static byte[] ComputeHash(string a, byte[] b)
        {
            byte[] result;
            // A null or empty name returns null instead of throwing.
            if (a == null || a.Length <= 0)
            {
                result = null;
            }
            else
            {
                // Upper-casing makes the "MD" prefix test case-insensitive, so "md5" becomes "MD5"
                // and is caught too.
                a = a.ToUpper();
                if (CryptoSettings.p && a.StartsWith("MD"))
                {
                    throw new CryptographicException(string.Concat(new string[]
                    {
                        "Hash algorithm \"",
                        a,
                        "\" is not supported in FIPS compliance mode."
                    }));
                }
                result = ByteStringDecoder.a(a, b);
            }
            return result;
        }
    }
}

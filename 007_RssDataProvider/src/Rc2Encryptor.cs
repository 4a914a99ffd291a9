/*
 * Encrypts a byte array with RC2 in a single call, using data a, key b, IV d and key size e (in
 * bits, as SymmetricAlgorithm.KeySize takes it). It refuses to run when CryptoSettings.p is set.
 */
using RssDataProvider;
using System.Security.Cryptography;

namespace RssDataProvider
{
    internal sealed class Rc2Encryptor
    {
        public static byte[] EncryptRc2(byte[] a, byte[] b, byte[] d, int e)
        {
            if (CryptoSettings.p)
            {
                throw new CryptographicException("Symmetric algorithm \"RC2\" is not supported in FIPS compliance mode.");
            }

            ICryptoTransform cryptoTransform = null;
            SymmetricAlgorithm symmetricAlgorithm = new Rc2Algorithm();

            ((Rc2Algorithm)symmetricAlgorithm).KeySize = e;
            // With PKCS7 padding, input of any length, including empty, encrypts to whole blocks.
            symmetricAlgorithm.Padding = PaddingMode.PKCS7;
            cryptoTransform = symmetricAlgorithm.CreateEncryptor(b, d);
            return cryptoTransform.TransformFinalBlock(a, 0, a.Length);
        }
    }
}

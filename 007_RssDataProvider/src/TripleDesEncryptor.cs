/*
 * Encrypts data a in one TransformFinalBlock call, using the SymmetricAlgorithm returned by
 * ByteStringDecoder.Y("3des") with key b, IV d and PKCS7 padding.
 */
using RssDataProvider;
using System;
using System.Security.Cryptography;

namespace RssDataProvider
{
    internal sealed class TripleDesEncryptor
    {
        public static byte[] EncryptTripleDes(byte[] a, byte[] b, byte[] d)
        {
            ICryptoTransform cryptoTransform = null;
            SymmetricAlgorithm symmetricAlgorithm = ByteStringDecoder.Y("3des");
            symmetricAlgorithm.Padding = PaddingMode.PKCS7;
            // The encryptor receives a fresh copy of the IV rather than d itself.
            byte[] array = new byte[d.Length];
            Array.Copy(d, 0, array, 0, d.Length);
            cryptoTransform = symmetricAlgorithm.CreateEncryptor(b, array);
            return cryptoTransform.TransformFinalBlock(a, 0, a.Length);
        }
    }
}

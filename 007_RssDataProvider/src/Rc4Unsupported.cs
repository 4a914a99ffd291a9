/*
 * These are RC4 encrypt and decrypt entry points that both throw unconditionally. The message says
 * RC4 needs UseCryptoAPI to be true.
 */
using System;

namespace RssDataProvider
{
    internal sealed class Rc4Unsupported
    {
        public static byte[] Rc4Encrypt(byte[] a, byte[] b)
        {
            throw new Exception("RC4 is not supported unless UseCryptoAPI is true.");
        }

        public static byte[] Rc4Decrypt(byte[] a, byte[] b)
        {
            throw new Exception("RC4 is not supported unless UseCryptoAPI is true.");
        }
    }
}

/*
 * Computes an HMAC from a caller-supplied hash algorithm and a 64-byte block, using the
 * inner-pad/outer-pad construction. NormalizeKey turns any key into the 64-byte key that
 * ComputeHmac indexes directly, so keys pass through it first.
 */
using System;
using System.Security.Cryptography;

namespace ODataProvider
{
    /**
    * HMAC implementation used in OAuth message signing.
    */
    internal sealed class HmacSigner
    {

        /// <summary>
        /// Reads key[0] to key[63] directly, so the key needs at least 64 bytes, as NormalizeKey
        /// returns. The result is H((key^0x5c) || H((key^0x36) || message)), and the algorithm
        /// fixes its length.
        /// </summary>
        internal static byte[] ComputeHmac(HashAlgorithm algorithm, byte[] key, byte[] message) {
            byte[] innerPad = new byte[64];
            for(int i = 0; i < 64; i++) innerPad[i] = (byte)(key[i] ^ 0x36);
            byte[] outerPad = new byte[64];
            for(int i = 0; i < 64; i++) outerPad[i] = (byte)(key[i] ^ 0x5c);
            byte[] innerData = new byte[64 + message.Length];
            ArrayHelper.Copy(innerPad, 0, innerData, 0, 64);
            ArrayHelper.Copy(message, 0, innerData, 64, message.Length);
            byte[] innerHash = algorithm.ComputeHash(innerData);
            byte[] outerData = new byte[64 + innerHash.Length];
            ArrayHelper.Copy(outerPad, 0, outerData, 0, 64);
            ArrayHelper.Copy(innerHash, 0, outerData, 64, innerHash.Length);
            return algorithm.ComputeHash(outerData);
        }

        /// <summary>
        /// A key longer than 64 bytes is replaced by its hash. The result is then copied into a
        /// zero-filled 64-byte array, so a 20-byte key gives 20 key bytes followed by 44 zeros.
        /// </summary>
        internal static byte[] NormalizeKey(HashAlgorithm algorithm, byte[] bytes) {
            if (bytes.Length > 64) {
                bytes = algorithm.ComputeHash(bytes);
            }
            byte[] normalized = new byte[64];
            ArrayHelper.Copy(bytes, 0, normalized, 0, Math.Min(64, bytes.Length));
            return normalized;
        }

    }
}

// The crypto settings and algorithm lookups that Rc2Encryptor, TripleDesEncryptor, HashHelper and
// SecurityContext call, written from their callers on the framework's algorithms.
namespace RssDataProvider
{
    using System;
    using System.Security.Cryptography;

    internal static class CryptoSettings
    {
        /// <summary>FIPS compliance mode: the framework's setting.</summary>
        public static bool p => CryptoConfig.AllowOnlyFipsAlgorithms;

        /// <summary>A security context's key until one is set: none.</summary>
        public static readonly byte[] dpc = new byte[0];
    }

    /// <summary>Symmetric and hash algorithms by name.</summary>
    internal static class ByteStringDecoder
    {
        /// <summary>The symmetric algorithm of a name ("3des", "des", "rc2", "aes").</summary>
        public static SymmetricAlgorithm Y(string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "3des": return TripleDES.Create();
                case "des": return DES.Create();
                case "rc2": return RC2.Create();
                case "aes": return Aes.Create();
                default: throw new CryptographicException("Unsupported symmetric algorithm \"" + name + "\".");
            }
        }

        /// <summary>The hash of the bytes by the algorithm's name (MD5, SHA1, SHA-256 ...).</summary>
        public static byte[] a(string name, byte[] data)
        {
            HashAlgorithm hash = HashAlgorithm.Create(name.Replace("-", ""));
            if (hash == null)
            {
                throw new CryptographicException("Unsupported hash algorithm \"" + name + "\".");
            }
            return hash.ComputeHash(data);
        }
    }

    /// <summary>RC2 at the key size set (the framework's RC2 does the work).</summary>
    internal sealed class Rc2Algorithm : RC2
    {
        private RC2 Configured()
        {
            RC2 rc2 = RC2.Create();
            rc2.KeySize = KeySize;
            rc2.EffectiveKeySize = KeySize;
            rc2.Mode = Mode;
            rc2.Padding = Padding;
            return rc2;
        }

        public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV) => Configured().CreateEncryptor(rgbKey, rgbIV);

        public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV) => Configured().CreateDecryptor(rgbKey, rgbIV);

        public override void GenerateKey() => KeyValue = Configured().Key;

        public override void GenerateIV() => IVValue = Configured().IV;
    }
}

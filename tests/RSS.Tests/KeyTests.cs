using System;
using System.Linq;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using RssDataProvider;
using Xunit;

namespace RSS.Tests
{
    /// <summary>The key files read DER keys into keys the key factory checks.</summary>
    public class KeyTests
    {
        [Fact]
        public void Pkcs8KeysAreReadAndABrokenRsaKeyIsRefused()
        {
            RsaKeyPairGenerator rsa = new RsaKeyPairGenerator();
            rsa.Init(new RsaKeyGenerationParameters(Org.BouncyCastle.Math.BigInteger.ValueOf(65537), new SecureRandom(), 1024, 25));
            RsaPrivateCrtKeyParameters rsaPrivate = (RsaPrivateCrtKeyParameters)rsa.GenerateKeyPair().Private;
            byte[] rsaDer = PrivateKeyInfoFactory.CreatePrivateKeyInfo(rsaPrivate).GetDerEncoded();
            RsaEncryptedPrivateKey rsaKey = new RsaEncryptedPrivateKey(rsaDer, null);
            Assert.Equal(1024, rsaKey.GetKeySize());
            Assert.NotNull(rsaKey.GetPublicKey());
            Assert.NotNull(rsaKey.GetPrivateKey());

            // An even modulus is no RSA modulus: the factory's check refuses it.
            byte[] broken = (byte[])rsaDer.Clone();
            byte[] modulus = rsaPrivate.Modulus.ToByteArrayUnsigned();
            int modulusAt = 0;
            while (!broken.Skip(modulusAt).Take(modulus.Length).SequenceEqual(modulus))
            {
                modulusAt++;
            }
            broken[modulusAt + modulus.Length - 1] &= 0xFE;
            FtpException2 error = Assert.Throws<FtpException2>(() => new RsaEncryptedPrivateKey(broken, null));
            Assert.Equal("Could not validate RSA key data.", error.Message);

            ECKeyPairGenerator ec = new ECKeyPairGenerator();
            ec.Init(new ECKeyGenerationParameters(Org.BouncyCastle.Asn1.Sec.SecObjectIdentifiers.SecP256r1, new SecureRandom()));
            byte[] ecDer = PrivateKeyInfoFactory.CreatePrivateKeyInfo(ec.GenerateKeyPair().Private).GetDerEncoded();
            EcPrivateKeyPkcs8 ecKey = new EcPrivateKeyPkcs8(ecDer, null);
            Assert.Equal(256, ecKey.CurveIdentifier);
            Assert.NotNull(ecKey.GetPrivateKey());
        }
    }
}

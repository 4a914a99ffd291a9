// What the key files (AsymmetricKeyBase and the Rsa*, Dsa*, Ec*, EdDsa* keys) are built on, written
// from their callers: the big integer, the key factory, the EC curve classes and the key encoders.
// The arithmetic and the key checks are BouncyCastle.Cryptography's.
using System;
using System.IO;
using System.Text;
using Bc = Org.BouncyCastle;

/// <summary>The base of the key objects of an EC key (as EcPrivateKey names it, in no namespace).</summary>
internal abstract class EcKeyBase
{
}

namespace RssDataProvider
{
    /// <summary>A key component error (code and message).</summary>
    internal class FtpException2 : Exception
    {
        private readonly int code;

        public FtpException2(string message) : this(0, message) { }

        public FtpException2(int code, string message) : base(message) { this.code = code; }

        /// <summary>Another error under its own code (0 for one that is no FtpException2).</summary>
        public FtpException2(Exception inner) : this(inner, inner is FtpException2 e ? e.code : 0, inner.Message) { }

        public FtpException2(Exception inner, int code, string message) : base(message, inner) { this.code = code; }

        public int V() => code;

        /// <summary>An error's message.</summary>
        public static string T(Exception e) => e.Message;
    }

    internal interface IPublicKey
    {
    }

    internal interface IPrivateKey
    {
    }

    /// <summary>A key that encodes itself (X.509 for a public key, PKCS#8 for a private one).</summary>
    internal interface IEncodableKey
    {
        byte[] EncodeToBytes();
    }

    internal interface ICurveKey
    {
        EcDomainParameters GetCurve();
    }

    internal interface IEcPublicKey : ICurveKey
    {
        EcPoint GetPublicPoint();
    }

    /// <summary>A big integer: Mod, Subtract, ModInverse, ModPow, its bit length (GetBitLength) and bytes (ToByteArray).</summary>
    internal sealed class KeyInteger
    {
        public static readonly KeyInteger dmv = new KeyInteger(Bc.Math.BigInteger.One);

        internal readonly Bc.Math.BigInteger Value;

        public KeyInteger(int sign, byte[] magnitude)
        {
            Value = new Bc.Math.BigInteger(sign, magnitude);
        }

        internal KeyInteger(Bc.Math.BigInteger value)
        {
            Value = value;
        }

        public KeyInteger Mod(KeyInteger modulus) => new KeyInteger(Value.Mod(modulus.Value));

        public KeyInteger Subtract(KeyInteger other) => new KeyInteger(Value.Subtract(other.Value));

        public KeyInteger ModInverse(KeyInteger modulus) => new KeyInteger(Value.ModInverse(modulus.Value));

        public KeyInteger ModPow(KeyInteger exponent, KeyInteger modulus) => new KeyInteger(Value.ModPow(exponent.Value, modulus.Value));

        public int GetBitLength() => Value.BitLength;

        /// <summary>The two's-complement bytes, most significant first.</summary>
        public byte[] ToByteArray() => Value.ToByteArray();

        public override bool Equals(object obj) => obj is KeyInteger other && Value.Equals(other.Value);

        public override int GetHashCode() => Value.GetHashCode();
    }

    internal sealed class RsaPublicKeyParameters
    {
        internal readonly KeyInteger Modulus, Exponent;
        public RsaPublicKeyParameters(KeyInteger modulus, KeyInteger exponent) { Modulus = modulus; Exponent = exponent; }
    }

    internal sealed class RsaPrivateKeyBasic
    {
        internal readonly KeyInteger Modulus, Exponent;
        public RsaPrivateKeyBasic(KeyInteger modulus, KeyInteger exponent) { Modulus = modulus; Exponent = exponent; }
    }

    internal sealed class RsaPrivateKeyCrt
    {
        internal readonly KeyInteger[] Values;
        public RsaPrivateKeyCrt(KeyInteger n, KeyInteger e, KeyInteger d, KeyInteger p, KeyInteger q, KeyInteger dp, KeyInteger dq, KeyInteger qInv)
        {
            Values = new[] { n, e, d, p, q, dp, dq, qInv };
        }
    }

    internal sealed class DsaPublicKeyParameters
    {
        internal readonly KeyInteger Y, P, Q, G;
        public DsaPublicKeyParameters(KeyInteger y, KeyInteger p, KeyInteger q, KeyInteger g) { Y = y; P = p; Q = q; G = g; }
    }

    internal sealed class DsaPrivateKeyParameters
    {
        internal readonly KeyInteger X, P, Q, G;
        public DsaPrivateKeyParameters(KeyInteger x, KeyInteger p, KeyInteger q, KeyInteger g) { X = x; P = p; Q = q; G = g; }
    }

    /// <summary>An RSA or DSA key made by the key factory, with its encoding.</summary>
    internal sealed class ProviderKey : IPublicKey, IPrivateKey, IEncodableKey
    {
        internal readonly Bc.Crypto.AsymmetricKeyParameter Parameters;

        public ProviderKey(Bc.Crypto.AsymmetricKeyParameter parameters) { Parameters = parameters; }

        public byte[] EncodeToBytes()
        {
            return Parameters.IsPrivate
                ? Bc.Pkcs.PrivateKeyInfoFactory.CreatePrivateKeyInfo(Parameters).GetDerEncoded()
                : Bc.X509.SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(Parameters).GetDerEncoded();
        }
    }

    /// <summary>
    /// The key factory of a key type ("RSA", "DSA"): Kl makes a public key, Kn a private key from
    /// the key's integers, which it checks. There is one provider here, whatever name is given.
    /// </summary>
    internal sealed class KeyProvider
    {
        private readonly string keyType;

        private KeyProvider(string keyType) { this.keyType = keyType; }

        public static KeyProvider r(string kty) => b(kty, null);

        public static KeyProvider b(string kty, string provider)
        {
            if (kty != "RSA" && kty != "DSA")
            {
                throw new FtpException2(280, "Unsupported key type: " + kty);
            }
            return new KeyProvider(kty);
        }

        public IPublicKey Kl(object keySpec)
        {
            if (keyType == "RSA" && keySpec is RsaPublicKeyParameters rsa)
            {
                return new ProviderKey(new Bc.Crypto.Parameters.RsaKeyParameters(false, rsa.Modulus.Value, rsa.Exponent.Value));
            }
            if (keyType == "DSA" && keySpec is DsaPublicKeyParameters dsa)
            {
                return new ProviderKey(new Bc.Crypto.Parameters.DsaPublicKeyParameters(dsa.Y.Value, new Bc.Crypto.Parameters.DsaParameters(dsa.P.Value, dsa.Q.Value, dsa.G.Value)));
            }
            throw new FtpException2(280, "Invalid key specification for " + keyType + ".");
        }

        public IPrivateKey Kn(object keySpec)
        {
            if (keyType == "RSA" && keySpec is RsaPrivateKeyCrt crt)
            {
                Bc.Math.BigInteger[] v = Array.ConvertAll(crt.Values, k => k.Value);
                return new ProviderKey(new Bc.Crypto.Parameters.RsaPrivateCrtKeyParameters(v[0], v[1], v[2], v[3], v[4], v[5], v[6], v[7]));
            }
            if (keyType == "RSA" && keySpec is RsaPrivateKeyBasic basic)
            {
                return new ProviderKey(new Bc.Crypto.Parameters.RsaKeyParameters(true, basic.Modulus.Value, basic.Exponent.Value));
            }
            if (keyType == "DSA" && keySpec is DsaPrivateKeyParameters dsa)
            {
                return new ProviderKey(new Bc.Crypto.Parameters.DsaPrivateKeyParameters(dsa.X.Value, new Bc.Crypto.Parameters.DsaParameters(dsa.P.Value, dsa.Q.Value, dsa.G.Value)));
            }
            throw new FtpException2(280, "Invalid key specification for " + keyType + ".");
        }
    }

    /// <summary>A point (x, y) of a curve.</summary>
    internal sealed class EcPoint
    {
        private readonly KeyInteger px, py;
        public EcPoint(KeyInteger x, KeyInteger y) { px = x; py = y; }
        public KeyInteger GetX() => px;
        public KeyInteger GetY() => py;
    }

    /// <summary>The prime field of a curve: GetPrime its prime.</summary>
    internal sealed class EcPrimeField
    {
        private readonly KeyInteger prime;
        public EcPrimeField(KeyInteger prime) { this.prime = prime; }
        public KeyInteger GetPrime() => prime;
    }

    /// <summary>A curve y^2 = x^3 + ax + b: GetField its field, GetA a, GetB b, GetCofactor the cofactor of the domain it serves.</summary>
    internal sealed class EcCurve
    {
        private readonly EcPrimeField field;
        private readonly KeyInteger a, b;
        private readonly byte[] seed;
        internal int cofactor = 1;
        public EcCurve(EcPrimeField field, KeyInteger a, KeyInteger b, byte[] seed) { this.field = field; this.a = a; this.b = b; this.seed = seed; }
        public EcPrimeField GetField() => field;
        public KeyInteger GetA() => a;
        public KeyInteger GetB() => b;
        public int GetCofactor() => cofactor;
    }

    /// <summary>A curve's domain: GetCurve the curve, GetGenerator the generator, GetOrder the order.</summary>
    internal sealed class EcDomainParameters
    {
        private readonly EcCurve curve;
        private readonly EcPoint generator;
        private readonly KeyInteger order;
        public EcDomainParameters(EcCurve curve, EcPoint generator, KeyInteger order, int cofactor)
        {
            this.curve = curve;
            this.generator = generator;
            this.order = order;
            curve.cofactor = cofactor;
        }
        public EcCurve GetCurve() => curve;
        public EcPoint GetGenerator() => generator;
        public KeyInteger GetOrder() => order;
    }

    /// <summary>
    /// The curves known by id (their size in bits): p, djl (a), N (b), djm and djn (the generator),
    /// e (the order), C (the cofactor). P finds the id of explicit parameters, or -1.
    /// </summary>
    internal sealed class EcCurveTable
    {
        private static readonly int[] Ids = { 256, 384, 521 };

        internal byte[] p, djl, N, djm, djn, e;
        internal int C;

        public EcCurveTable(byte[] p, byte[] a, byte[] b, byte[] gx, byte[] gy, byte[] n, int h)
        {
            this.p = p; djl = a; N = b; djm = gx; djn = gy; e = n; C = h;
        }

        public static EcCurveTable x(int curveId)
        {
            string oid = EcCurveUtilities.f(curveId);
            if (oid == null)
            {
                return null;
            }
            Bc.Asn1.X9.X9ECParameters curve = Bc.Asn1.X9.ECNamedCurveTable.GetByOid(new Bc.Asn1.DerObjectIdentifier(oid));
            Bc.Math.EC.ECPoint g = curve.G.Normalize();
            return new EcCurveTable(curve.Curve.Field.Characteristic.ToByteArray(), curve.Curve.A.ToBigInteger().ToByteArray(),
                curve.Curve.B.ToBigInteger().ToByteArray(), g.AffineXCoord.ToBigInteger().ToByteArray(),
                g.AffineYCoord.ToBigInteger().ToByteArray(), curve.N.ToByteArray(), curve.H.IntValue);
        }

        public int P()
        {
            foreach (int id in Ids)
            {
                EcCurveTable known = x(id);
                if (Same(p, known.p) && Same(djl, known.djl) && Same(N, known.N) && Same(djm, known.djm)
                    && Same(djn, known.djn) && Same(e, known.e) && C == known.C)
                {
                    return id;
                }
            }
            return -1;
        }

        private static bool Same(byte[] a, byte[] b)
        {
            return a != null && b != null && new Bc.Math.BigInteger(1, a).Equals(new Bc.Math.BigInteger(1, b));
        }
    }

    /// <summary>
    /// Curve ids (the size in bits) and their OIDs: T the id of an OID (-1 unknown), f the OID of an
    /// id, Q the byte length of a coordinate, a splits an uncompressed point.
    /// </summary>
    internal static class EcCurveUtilities
    {
        public static readonly string R = "1.2.840.10045.3.1.7";
        public static readonly string K = "1.3.132.0.34";
        public static readonly string H = "1.3.132.0.35";

        public static int T(string oid)
        {
            return oid == R ? 256 : oid == K ? 384 : oid == H ? 521 : -1;
        }

        public static string f(int curveId)
        {
            return curveId == 256 ? R : curveId == 384 ? K : curveId == 521 ? H : null;
        }

        public static int Q(int curveId)
        {
            return curveId < 0 ? -1 : (curveId + 7) / 8;
        }

        public static void a(byte[] point, ref byte[] x, ref byte[] y)
        {
            Array.Copy(point, 1, x, 0, x.Length);
            Array.Copy(point, 1 + x.Length, y, 0, y.Length);
        }
    }

    /// <summary>The parts of a key to encode: B the curve, q and F the point's x and y, S the scalar, r a public key.</summary>
    internal sealed class KeyComponents
    {
        public int B;
        public byte[] q, F, S, r;

        /// <summary>An unsigned number's bytes at a fixed length (leading zeros added or dropped).</summary>
        public static byte[] D(byte[] value, int length)
        {
            int start = 0;
            while (start < value.Length - 1 && value[start] == 0 && value.Length - start > length)
            {
                start++;
            }
            int count = value.Length - start;
            byte[] result = new byte[Math.Max(length, count)];
            Array.Copy(value, start, result, result.Length - count, count);
            return result;
        }
    }

    internal static class KeyEncoding
    {
        internal const string EcPublicKeyOid = "1.2.840.10045.2.1";

        internal static byte[] Sequence(params byte[][] parts)
        {
            Asn1Writer writer = new Asn1Writer();
            foreach (byte[] part in parts)
            {
                if (part != null)
                {
                    writer.Append(part);
                }
            }
            writer.WrapSequence();
            return writer.ToArray();
        }

        internal static byte[] Oid(string oid) => Asn1Writer.Element(6, Asn1Writer.EncodeOid(oid));

        internal static byte[] Int(int value) => Asn1Writer.Element(2, new[] { (byte)value });

        internal static byte[] Octets(byte[] value) => Asn1Writer.Element(4, value);

        internal static byte[] Bits(byte[] value) => Asn1Writer.Element(3, BitContent(value));

        /// <summary>A BIT STRING's content: no unused bits, then the bytes.</summary>
        internal static byte[] BitContent(byte[] value)
        {
            byte[] content = new byte[value.Length + 1];
            Array.Copy(value, 0, content, 1, value.Length);
            return content;
        }
    }

    /// <summary>An EC private key as PKCS#8 (the point and scalar of I).</summary>
    internal sealed class SshEcPrivateKeyEncoder
    {
        public KeyComponents I;

        public byte[] Kv()
        {
            byte[] point = EcKeyBase.EncodePoint(I.q, I.F, I.B);
            byte[] ecKey = KeyEncoding.Sequence(KeyEncoding.Int(1), KeyEncoding.Octets(I.S), Asn1Writer.Element(0xA1, KeyEncoding.Bits(point)));
            return KeyEncoding.Sequence(KeyEncoding.Int(0),
                KeyEncoding.Sequence(KeyEncoding.Oid(KeyEncoding.EcPublicKeyOid), KeyEncoding.Oid(EcCurveUtilities.f(I.B))),
                KeyEncoding.Octets(ecKey));
        }
    }

    /// <summary>An EC public key (curve OID n, point X) as X.509 SubjectPublicKeyInfo.</summary>
    internal sealed class SshEcPublicKeyEncoder
    {
        public string n;
        public byte[] X;

        public byte[] Kv()
        {
            return KeyEncoding.Sequence(KeyEncoding.Sequence(KeyEncoding.Oid(KeyEncoding.EcPublicKeyOid), KeyEncoding.Oid(n)), KeyEncoding.Bits(X));
        }
    }

    /// <summary>An EdDSA private key (curve OID K, private D, public o) as PKCS#8.</summary>
    internal sealed class SshEdPrivateKeyEncoder
    {
        public string K;
        public byte[] D, o;

        public byte[] Kv()
        {
            return KeyEncoding.Sequence(KeyEncoding.Int(o != null ? 1 : 0), KeyEncoding.Sequence(KeyEncoding.Oid(K)),
                KeyEncoding.Octets(KeyEncoding.Octets(D)), o != null ? Asn1Writer.Element(0x81, KeyEncoding.BitContent(o)) : null);
        }
    }

    /// <summary>An EdDSA public key (curve OID V, bytes x) as X.509 SubjectPublicKeyInfo.</summary>
    internal sealed class SshEdPublicKeyEncoder
    {
        public string V;
        public byte[] x;

        public byte[] Kv()
        {
            return KeyEncoding.Sequence(KeyEncoding.Sequence(KeyEncoding.Oid(V)), KeyEncoding.Bits(x));
        }
    }

    /// <summary>
    /// SSH wire data: pQ, pj and pL read a length-prefixed string (pu as text); Qe and QQ write one.
    /// </summary>
    internal sealed class SshBuffer
    {
        private readonly byte[] data;
        private int pos;
        private readonly MemoryStream output = new MemoryStream();

        public SshBuffer(byte[] data) { this.data = data; }

        public byte[] pQ()
        {
            if (pos + 4 > data.Length)
            {
                throw new FtpException2(280, "SSH data ends early.");
            }
            int length = (data[pos] << 24) | (data[pos + 1] << 16) | (data[pos + 2] << 8) | data[pos + 3];
            if (length < 0 || pos + 4 + length > data.Length)
            {
                throw new FtpException2(280, "SSH data ends early.");
            }
            byte[] value = new byte[length];
            Array.Copy(data, pos + 4, value, 0, length);
            pos += 4 + length;
            return value;
        }

        public byte[] pj() => pQ();

        public byte[] pL() => pQ();

        public string pu() => Encoding.UTF8.GetString(pQ());

        public void QQ(byte[] value)
        {
            output.WriteByte((byte)(value.Length >> 24));
            output.WriteByte((byte)(value.Length >> 16));
            output.WriteByte((byte)(value.Length >> 8));
            output.WriteByte((byte)value.Length);
            output.Write(value, 0, value.Length);
        }

        public void Qe(string value) => QQ(Encoding.UTF8.GetBytes(value));
    }

    internal static class RandomBytes
    {
        /// <summary>A copy of the bytes.</summary>
        public static byte[] o(byte[] data) => (byte[])data.Clone();
    }
}

using System;
using System.Globalization;
using System.Numerics;
using System.Security.Cryptography;

namespace SshTransport
{
	/// <summary>
	/// Arbitrary-size integer of the key exchange, with the byte forms SSH uses: built from a
	/// magnitude (sign 1, unsigned big-endian bytes), from two's-complement bytes or from text in a
	/// radix; P gives the two's-complement bytes (the body of an SSH mpint), K the bit length, tI
	/// the text in a radix, w the power modulo a number.
	/// </summary>
	internal sealed class BigNumber
	{
		private readonly BigInteger value;

		public BigNumber(BigInteger value) { this.value = value; }

		public BigNumber(int sign, byte[] magnitude)
		{
			value = FromUnsigned(magnitude);
			if (sign < 0) value = -value;
		}

		public BigNumber(byte[] twosComplement)
		{
			byte[] little = (byte[])twosComplement.Clone();
			Array.Reverse(little);
			value = new BigInteger(little);
		}

		public BigNumber(string text, int radix)
		{
			value = radix == 16 ? BigInteger.Parse("0" + text, NumberStyles.HexNumber) : BigInteger.Parse(text, CultureInfo.InvariantCulture);
		}

		internal BigInteger Value { get { return value; } }

		internal static BigInteger FromUnsigned(byte[] magnitude)
		{
			byte[] little = new byte[magnitude.Length + 1];
			for (int index = 0; index < magnitude.Length; index++) little[index] = magnitude[magnitude.Length - 1 - index];
			return new BigInteger(little);
		}

		/// <summary>Unsigned big-endian bytes of a non-negative number in exactly size bytes.</summary>
		internal static byte[] ToUnsigned(BigInteger number, int size)
		{
			byte[] little = number.ToByteArray();
			byte[] result = new byte[size];
			for (int index = 0; index < size && index < little.Length; index++) result[size - 1 - index] = little[index];
			return result;
		}

		public byte[] P()
		{
			byte[] bytes = value.ToByteArray();
			Array.Reverse(bytes);
			return bytes;
		}

		public int K()
		{
			BigInteger magnitude = BigInteger.Abs(value);
			int bits = 0;
			while (magnitude > 0) { magnitude >>= 1; bits++; }
			return bits;
		}

		public string tI(int radix)
		{
			if (radix != 16) return value.ToString(CultureInfo.InvariantCulture);
			string text = BigInteger.Abs(value).ToString("x").TrimStart('0');
			return (value.Sign < 0 ? "-" : "") + (text.Length == 0 ? "0" : text);
		}

		public BigNumber w(BigNumber exponent, BigNumber modulus)
		{
			BigInteger baseValue = value;
			BigInteger power = exponent.value;
			if (power.Sign < 0)
			{
				baseValue = CurveHelper.Inverse(baseValue, modulus.value);
				power = -power;
			}
			BigInteger result = BigInteger.ModPow(baseValue, power, modulus.value);
			if (result.Sign < 0) result += modulus.value;
			return new BigNumber(result);
		}
	}

	/// <summary>
	/// A public key as SshClientSession compares them (Equals on the key's SSH blob); the key
	/// materials derive from it.
	/// </summary>
	internal abstract class nKg
	{
		internal byte[] Blob;

		public override bool Equals(object other)
		{
			nKg key = other as nKg;
			return key != null && ByteUtil.q(Blob, key.Blob);
		}

		public override int GetHashCode() { return Blob == null ? 0 : Blob.Length; }
	}

	/// <summary>RSA public key: xu modulus, xR public exponent.</summary>
	internal class RsaPublicKeyMaterial : nKg
	{
		internal BigNumber Modulus, Exponent;
		public BigNumber xu() { return Modulus; }
		public BigNumber xR() { return Exponent; }
	}

	/// <summary>RSA private key: xu modulus, xp private exponent.</summary>
	internal class RsaKeyMaterial
	{
		internal BigNumber Modulus, PrivateExponent;
		public BigNumber xu() { return Modulus; }
		public BigNumber xp() { return PrivateExponent; }
	}

	/// <summary>RSA private key with its CRT values: xh public exponent, xL p, xe q, xN dp, xW dq, xg q^-1 mod p.</summary>
	internal class RsaPrivateKeyMaterial : RsaKeyMaterial
	{
		internal BigNumber PublicExponent, P, Q, DP, DQ, InverseQ;
		public BigNumber xh() { return PublicExponent; }
		public BigNumber xL() { return P; }
		public BigNumber xe() { return Q; }
		public BigNumber xN() { return DP; }
		public BigNumber xW() { return DQ; }
		public BigNumber xg() { return InverseQ; }
	}

	/// <summary>DSA domain: xM p, xx q, xI g.</summary>
	internal class DsaParameters
	{
		internal BigNumber P, Q, G;
		public BigNumber xM() { return P; }
		public BigNumber xx() { return Q; }
		public BigNumber xI() { return G; }
	}

	/// <summary>DSA public key: xB y, xk the domain.</summary>
	internal class DsaPublicKeyMaterial : nKg
	{
		internal BigNumber Y;
		internal DsaParameters Domain;
		public BigNumber xB() { return Y; }
		public DsaParameters xk() { return Domain; }
	}

	/// <summary>DSA private key: xt x, xk the domain.</summary>
	internal class DsaKeyMaterial
	{
		internal BigNumber X;
		internal DsaParameters Domain;
		public BigNumber xt() { return X; }
		public DsaParameters xk() { return Domain; }
	}

	/// <summary>Elliptic-curve public key (NIST curve index and point).</summary>
	internal class EcPublicKeyMaterial : nKg
	{
		internal int Curve;
		internal byte[] X, Y;
	}

	/// <summary>Elliptic-curve private key (NIST curve index and scalar).</summary>
	internal class EcKeyMaterial
	{
		internal int Curve;
		internal byte[] D;
	}

	/// <summary>Edwards-curve public key (ssh-ed25519).</summary>
	internal class EdPublicKeyMaterial : nKg
	{
		internal byte[] Key;
	}

	/// <summary>Edwards-curve private key.</summary>
	internal class EdKeyMaterial
	{
		internal byte[] Key;
	}

	/// <summary>
	/// An elliptic-curve key as the key exchange and signatures use it: U the curve (0 nistp256,
	/// 1 nistp384, 2 nistp521, 3 ed25519), B and J the public point's coordinates, u the private
	/// scalar; K(false) gives the encoded public point (04 || X || Y).
	/// </summary>
	internal class EcdsaKey
	{
		public int U;
		public byte[] B;
		public byte[] J;
		public byte[] u;

		public byte[] K(bool compressed)
		{
			byte[] point = new byte[1 + B.Length + J.Length];
			point[0] = 4;
			Array.Copy(B, 0, point, 1, B.Length);
			Array.Copy(J, 0, point, 1 + B.Length, J.Length);
			return point;
		}

		/// <summary>An mpint body as unsigned bytes of the given size.</summary>
		public static byte[] K(byte[] mpint, int size)
		{
			return BigNumber.ToUnsigned(BigNumber.FromUnsigned(mpint), size);
		}
	}

	/// <summary>
	/// The NIST prime curves P-256, P-384 and P-521 (y^2 = x^3 - 3x + b): key pairs for ECDH (H
	/// chooses the curve, xM makes a pair), the shared secret (q), point decoding (O), coordinate
	/// size (G) and the check of ECDSA signatures over r || s (Verify); aS tells an Edwards-curve key.
	/// </summary>
	internal sealed class CurveHelper
	{
		private static readonly string[][] Curves = new string[][]
		{
			new string[] { "ffffffff00000001000000000000000000000000ffffffffffffffffffffffff", "5ac635d8aa3a93e7b3ebbd55769886bc651d06b0cc53b0f63bce3c3e27d2604b",
				"6b17d1f2e12c4247f8bce6e563a440f277037d812deb33a0f4a13945d898c296", "4fe342e2fe1a7f9b8ee7eb4a7c0f9e162bce33576b315ececbb6406837bf51f5",
				"ffffffff00000000ffffffffffffffffbce6faada7179e84f3b9cac2fc632551" },
			new string[] { "fffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffeffffffff0000000000000000ffffffff",
				"b3312fa7e23ee7e4988e056be3f82d19181d9c6efe8141120314088f5013875ac656398d8a2ed19d2a85c8edd3ec2aef",
				"aa87ca22be8b05378eb1c71ef320ad746e1d3b628ba79b9859f741e082542a385502f25dbf55296c3a545e3872760ab7",
				"3617de4a96262c6f5d9e98bf9292dc29f8f41dbd289a147ce9da3113b5f0b8c00a60b1ce1d7e819d7a431d7c90ea0e5f",
				"ffffffffffffffffffffffffffffffffffffffffffffffffc7634d81f4372ddf581a0db248b0a77aecec196accc52973" },
			new string[] { "01ffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffff",
				"0051953eb9618e1c9a1f929a21a0b68540eea2da725b99b315f3b8b489918ef109e156193951ec7e937b1652c0bd3bb1bf073573df883d2c34f1ef451fd46b503f00",
				"00c6858e06b70404e9cd9e3ecb662395b4429c648139053fb521f828af606b4d3dbaa14b5e77efe75928fe1dc127a2ffa8de3348b3c1856a429bf97e7e31c2e5bd66",
				"011839296a789a3bc0045c8a5fb42c7d1bd998f54449579b446817afbd17273e662c97ee72995ef42640c550b9013fad0761353c7086a272c24088be94769fd16650",
				"01fffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffa51868783bf2f966b7fcc0148f709a5d03bb5c9b8899c47aebb6fb71e91386409" },
		};

		private int curve;

		private static BigInteger Hex(string text) { return BigInteger.Parse("0" + text, NumberStyles.HexNumber); }
		private static BigInteger Prime(int index) { return Hex(Curves[index][0]); }
		private static BigInteger Order(int index) { return Hex(Curves[index][4]); }

		/// <summary>Chooses the curve (0 P-256, 1 P-384, 2 P-521).</summary>
		public void H(int index) { curve = index; }

		/// <summary>Size in bytes of a coordinate on the curve.</summary>
		public static int G(int index) { return index == 0 ? 32 : index == 1 ? 48 : 66; }

		public static bool aS(EcdsaKey key) { return key != null && key.U == 3; }

		/// <summary>A new key pair on the chosen curve.</summary>
		public EcdsaKey xM(bool withPrivate)
		{
			BigInteger n = Order(curve);
			BigInteger d;
			do { d = BigNumber.FromUnsigned(CryptoUtil.ME(G(curve) + 8)) % n; } while (d.IsZero);
			BigInteger[] point = Multiply(curve, d, new BigInteger[] { Hex(Curves[curve][2]), Hex(Curves[curve][3]) });
			EcdsaKey key = new EcdsaKey();
			key.U = curve;
			key.B = BigNumber.ToUnsigned(point[0], G(curve));
			key.J = BigNumber.ToUnsigned(point[1], G(curve));
			key.u = withPrivate ? BigNumber.ToUnsigned(d, G(curve)) : null;
			return key;
		}

		/// <summary>Splits an encoded point (04 || X || Y) into its coordinates.</summary>
		public static void O(byte[] encoded, ref byte[] x, ref byte[] y)
		{
			int offset = encoded.Length - x.Length - y.Length;
			Array.Copy(encoded, offset, x, 0, x.Length);
			Array.Copy(encoded, offset + x.Length, y, 0, y.Length);
		}

		/// <summary>The ECDH shared secret: the X coordinate of the private scalar times the peer's point.</summary>
		public static byte[] q(byte[] privateKey, EcdsaKey peer, bool reserved)
		{
			BigInteger[] point = new BigInteger[] { BigNumber.FromUnsigned(peer.B), BigNumber.FromUnsigned(peer.J) };
			if (!OnCurve(peer.U, point)) throw new CryptographicException("The peer's point is not on the curve.");
			BigInteger[] shared = Multiply(peer.U, BigNumber.FromUnsigned(privateKey), point);
			return BigNumber.ToUnsigned(shared[0], G(peer.U));
		}

		/// <summary>Checks an ECDSA signature (r || s, each a coordinate long) over the data.</summary>
		public static bool Verify(EcdsaKey key, byte[] signature, byte[] data)
		{
			int size = G(key.U);
			BigInteger n = Order(key.U);
			BigInteger r = BigNumber.FromUnsigned(ByteUtil.K(signature, 0, size));
			BigInteger s = BigNumber.FromUnsigned(ByteUtil.K(signature, size, size));
			if (r.Sign <= 0 || r >= n || s.Sign <= 0 || s >= n) return false;
			BigInteger e = Digest(key.U, data);
			BigInteger w = Inverse(s, n);
			BigInteger[] g = new BigInteger[] { Hex(Curves[key.U][2]), Hex(Curves[key.U][3]) };
			BigInteger[] q = new BigInteger[] { BigNumber.FromUnsigned(key.B), BigNumber.FromUnsigned(key.J) };
			if (!OnCurve(key.U, q)) return false;
			BigInteger[] point = Add(key.U, Multiply(key.U, e * w % n, g), Multiply(key.U, r * w % n, q));
			return point != null && point[0] % n == r;
		}

		private static BigInteger Digest(int index, byte[] data)
		{
			HashAlgorithm hash = index == 0 ? (HashAlgorithm)SHA256.Create() : index == 1 ? (HashAlgorithm)SHA384.Create() : SHA512.Create();
			byte[] digest = hash.ComputeHash(data);
			BigInteger e = BigNumber.FromUnsigned(digest);
			int orderBits = new BigNumber(Order(index)).K();
			if (digest.Length * 8 > orderBits) e >>= digest.Length * 8 - orderBits;
			return e;
		}

		internal static BigInteger Inverse(BigInteger value, BigInteger modulus)
		{
			BigInteger a = ((value % modulus) + modulus) % modulus, m = modulus, x0 = 0, x1 = 1;
			while (a > 1 && m != 0)
			{
				BigInteger quotient = a / m, t = m;
				m = a % m; a = t;
				t = x0; x0 = x1 - quotient * x0; x1 = t;
			}
			return ((x1 % modulus) + modulus) % modulus;
		}

		private static bool OnCurve(int index, BigInteger[] point)
		{
			BigInteger p = Prime(index);
			BigInteger x = point[0], y = point[1];
			if (x.Sign < 0 || x >= p || y.Sign < 0 || y >= p) return false;
			BigInteger right = ((x * x * x - 3 * x + Hex(Curves[index][1])) % p + p) % p;
			return y * y % p == right;
		}

		private static BigInteger[] Add(int index, BigInteger[] a, BigInteger[] b)
		{
			if (a == null) return b;
			if (b == null) return a;
			BigInteger p = Prime(index);
			BigInteger slope;
			if (a[0] == b[0])
			{
				if ((a[1] + b[1]) % p == 0) return null;
				slope = (3 * a[0] * a[0] - 3) * Inverse(2 * a[1], p) % p;
			}
			else
			{
				slope = (b[1] - a[1]) * Inverse(b[0] - a[0], p) % p;
			}
			BigInteger x = ((slope * slope - a[0] - b[0]) % p + p) % p;
			BigInteger y = ((slope * (a[0] - x) - a[1]) % p + p) % p;
			return new BigInteger[] { x, y };
		}

		private static BigInteger[] Multiply(int index, BigInteger scalar, BigInteger[] point)
		{
			BigInteger[] result = null;
			BigInteger[] addend = point;
			while (scalar > 0)
			{
				if (!scalar.IsEven) result = Add(index, result, addend);
				addend = Add(index, addend, addend);
				scalar >>= 1;
			}
			return result;
		}
	}

	/// <summary>
	/// Ed25519 signatures (RFC 8032): Verify checks a 64-byte signature R || S with a 32-byte public
	/// key over the message.
	/// </summary>
	internal static class Ed25519
	{
		private static readonly BigInteger P = BigInteger.Pow(2, 255) - 19;
		private static readonly BigInteger L = BigInteger.Pow(2, 252) + BigInteger.Parse("27742317777372353535851937790883648493");
		private static readonly BigInteger D = Mod(-121665 * CurveHelper.Inverse(121666, P));
		private static readonly BigInteger I = BigInteger.ModPow(2, (P - 1) / 4, P);
		private static readonly BigInteger[] Base = Decode(Little("5866666666666666666666666666666666666666666666666666666666666666"));

		private static BigInteger Mod(BigInteger value) { value %= P; return value.Sign < 0 ? value + P : value; }

		private static byte[] Little(string hex)
		{
			byte[] data = new byte[hex.Length / 2];
			for (int index = 0; index < data.Length; index++) data[index] = Convert.ToByte(hex.Substring(index * 2, 2), 16);
			return data;
		}

		private static BigInteger FromLittle(byte[] data)
		{
			byte[] unsigned = new byte[data.Length + 1];
			Array.Copy(data, unsigned, data.Length);
			return new BigInteger(unsigned);
		}

		// points in extended coordinates (X, Y, Z, T)
		private static BigInteger[] Add(BigInteger[] a, BigInteger[] b)
		{
			BigInteger A = Mod((a[1] - a[0]) * (b[1] - b[0])), B = Mod((a[1] + a[0]) * (b[1] + b[0]));
			BigInteger C = Mod(2 * a[3] * b[3] * D), E = Mod(2 * a[2] * b[2]);
			BigInteger e = B - A, f = E - C, g = E + C, h = B + A;
			return new BigInteger[] { Mod(e * f), Mod(g * h), Mod(f * g), Mod(e * h) };
		}

		private static BigInteger[] Multiply(BigInteger scalar, BigInteger[] point)
		{
			BigInteger[] result = { 0, 1, 1, 0 };
			while (scalar > 0)
			{
				if (!scalar.IsEven) result = Add(result, point);
				point = Add(point, point);
				scalar >>= 1;
			}
			return result;
		}

		private static BigInteger[] Decode(byte[] encoded)
		{
			byte[] copy = (byte[])encoded.Clone();
			int sign = copy[31] >> 7;
			copy[31] &= 0x7f;
			BigInteger y = FromLittle(copy);
			if (y >= P) return null;
			BigInteger x2 = Mod((y * y - 1) * CurveHelper.Inverse(D * y * y + 1, P));
			BigInteger x = BigInteger.ModPow(x2, (P + 3) / 8, P);
			if (Mod(x * x - x2) != 0) x = Mod(x * I);
			if (Mod(x * x - x2) != 0) return null;
			if ((int)(x % 2) != sign) x = P - x;
			return new BigInteger[] { x, y, 1, Mod(x * y) };
		}

		private static bool Same(BigInteger[] a, BigInteger[] b)
		{
			return Mod(a[0] * b[2] - b[0] * a[2]) == 0 && Mod(a[1] * b[2] - b[1] * a[2]) == 0;
		}

		public static bool Verify(byte[] publicKey, byte[] signature, byte[] message)
		{
			if (publicKey == null || publicKey.Length != 32 || signature == null || signature.Length != 64) return false;
			BigInteger[] a = Decode(publicKey);
			BigInteger[] r = Decode(ByteUtil.K(signature, 0, 32));
			BigInteger s = FromLittle(ByteUtil.K(signature, 32, 32));
			if (a == null || r == null || s >= L) return false;
			byte[] hashed;
			using (var sha = SHA512.Create())
			{
				byte[] input = new byte[64 + message.Length];
				Array.Copy(signature, 0, input, 0, 32);
				Array.Copy(publicKey, 0, input, 32, 32);
				Array.Copy(message, 0, input, 64, message.Length);
				hashed = sha.ComputeHash(input);
			}
			BigInteger h = FromLittle(hashed) % L;
			return Same(Multiply(s, Base), Add(r, Multiply(h, a)));
		}
	}

	/// <summary>Makes the EcdsaKey of an elliptic-curve (f) or Edwards-curve (y) key pair.</summary>
	internal static class KeyBuilder
	{
		public static EcdsaKey f(EcKeyMaterial privateKey, EcPublicKeyMaterial publicKey)
		{
			EcdsaKey key = new EcdsaKey();
			if (publicKey != null) { key.U = publicKey.Curve; key.B = publicKey.X; key.J = publicKey.Y; }
			if (privateKey != null) { key.U = privateKey.Curve; key.u = privateKey.D; }
			return key;
		}

		public static EcdsaKey y(EdKeyMaterial privateKey, EdPublicKeyMaterial publicKey)
		{
			EcdsaKey key = new EcdsaKey();
			key.U = 3;
			if (publicKey != null) key.B = publicKey.Key;
			if (privateKey != null) key.u = privateKey.Key;
			return key;
		}
	}

	/// <summary>Writes an ssh-ed25519 public key blob.</summary>
	internal static class EcPublicKeyWriter
	{
		public static void T(EcdsaKey key, SshPacket blob)
		{
			blob.Yn("ssh-ed25519");
			blob.YE(key.B);
		}
	}

	/// <summary>Writes an ecdsa-sha2-nistpNNN public key blob.</summary>
	internal static class EcPublicBlobWriter
	{
		public static void y(EcdsaKey key, SshPacket blob)
		{
			string curve = key.U == 0 ? "nistp256" : key.U == 1 ? "nistp384" : "nistp521";
			blob.Yn("ecdsa-sha2-" + curve);
			blob.Yn(curve);
			blob.YE(key.K(false));
		}
	}

	/// <summary>A key operation the key can't do (a key without its private part).</summary>
	internal class KeyOperationException : Exception
	{
		public KeyOperationException(string message) : base(message) { }
	}

	/// <summary>
	/// A key or certificate of the SSH layer: a public key blob (store type 10, the server's host
	/// key) or an X.509 certificate (the x509v3 host keys). rY gives the key type (1 RSA, 2 DSA,
	/// 3 ECDSA, 4 Ed25519), rD the public key, rT the private key (none: keys are only read from
	/// blobs here), f the fingerprint, z and rr the subject and issuer.
	/// </summary>
	internal class HostKey
	{
		private readonly byte[] blob;
		private readonly nKg publicKey;
		private readonly int keyType;
		private readonly string subject = "";
		private readonly string issuer = "";
		private readonly byte[] encoded;

		/// <summary>An X.509 certificate in DER.</summary>
		public HostKey(byte[] certificate)
		{
			var x509 = new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate);
			encoded = certificate;
			subject = x509.Subject;
			issuer = x509.Issuer;
			RSA rsa = x509.PublicKey.Key as RSA;
			if (rsa == null) throw new SshException(1032, "Only RSA X.509 host keys are supported.");
			RSAParameters parameters = rsa.ExportParameters(false);
			SshPacket packet = new SshPacket();
			packet.Yn("ssh-rsa");
			packet.YE(new BigNumber(1, parameters.Exponent).P());
			packet.YE(new BigNumber(1, parameters.Modulus).P());
			blob = packet.O();
			publicKey = ReadBlob(blob, out keyType);
		}

		/// <summary>A key from a store: type 10 is an SSH public key blob.</summary>
		public HostKey(int storeType, byte[] store, string password, string subjectName)
		{
			if (storeType != CertStoreType.SshPublicKeyBlob)
			{
				throw new SshException(1032, "Certificate store type " + storeType + " is not supported for SSH keys.");
			}
			blob = store;
			publicKey = ReadBlob(blob, out keyType);
		}

		private static nKg ReadBlob(byte[] data, out int type)
		{
			SshPacket reader = new SshPacket(data);
			string algorithm = reader.xy();
			nKg key;
			if (algorithm == "ssh-rsa")
			{
				RsaPublicKeyMaterial rsa = new RsaPublicKeyMaterial();
				rsa.Exponent = new BigNumber(reader.xr());
				rsa.Modulus = new BigNumber(reader.xr());
				key = rsa; type = 1;
			}
			else if (algorithm == "ssh-dss")
			{
				DsaPublicKeyMaterial dsa = new DsaPublicKeyMaterial();
				dsa.Domain = new DsaParameters();
				dsa.Domain.P = new BigNumber(reader.xr());
				dsa.Domain.Q = new BigNumber(reader.xr());
				dsa.Domain.G = new BigNumber(reader.xr());
				dsa.Y = new BigNumber(reader.xr());
				key = dsa; type = 2;
			}
			else if (algorithm.StartsWith("ecdsa-sha2-nistp"))
			{
				EcPublicKeyMaterial ec = new EcPublicKeyMaterial();
				string curve = reader.xy();
				ec.Curve = curve == "nistp256" ? 0 : curve == "nistp384" ? 1 : 2;
				byte[] point = reader.xr();
				ec.X = new byte[CurveHelper.G(ec.Curve)];
				ec.Y = new byte[CurveHelper.G(ec.Curve)];
				CurveHelper.O(point, ref ec.X, ref ec.Y);
				key = ec; type = 3;
			}
			else if (algorithm == "ssh-ed25519")
			{
				EdPublicKeyMaterial ed = new EdPublicKeyMaterial();
				ed.Key = reader.xr();
				key = ed; type = 4;
			}
			else
			{
				throw new SshException(1032, "Unknown public key algorithm: " + algorithm);
			}
			key.Blob = data;
			return key;
		}

		public int rY() { return keyType; }
		public nKg rD() { return publicKey; }
		public object rT() { return null; }
		public bool rU() { return false; }
		public bool re() { return encoded == null; }
		public IntPtr rK() { return IntPtr.Zero; }
		public string z() { return subject; }
		public string rr() { return issuer; }

		/// <summary>The X.509 certificate's bytes, or the key blob.</summary>
		public byte[] X() { return encoded ?? blob; }

		/// <summary>Fingerprint of the key blob: "SHA256:base64" or the colon-separated MD5 hex.</summary>
		public string f(string hashName)
		{
			if (string.Equals(hashName, "SHA256", StringComparison.OrdinalIgnoreCase))
			{
				using (var sha = SHA256.Create()) return "SHA256:" + Convert.ToBase64String(sha.ComputeHash(blob)).TrimEnd('=');
			}
			using (var md5 = MD5.Create()) return BitConverter.ToString(md5.ComputeHash(blob)).Replace('-', ':').ToLowerInvariant();
		}
	}
}

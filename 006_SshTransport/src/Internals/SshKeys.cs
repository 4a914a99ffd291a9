using System;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Agreement;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities;

namespace SshTransport
{
	/// <summary>
	/// Arbitrary-size integer of the key exchange (the package's BigInteger), with the byte forms SSH
	/// uses: built from a magnitude (sign 1, unsigned big-endian bytes), from two's-complement bytes
	/// or from text in a radix; ToByteArray gives the two's-complement bytes (the body of an SSH
	/// mpint), GetBitLength the bit length, tI the text in a radix, ModPow the power modulo a number.
	/// </summary>
	internal sealed class BigNumber
	{
		private readonly BigInteger value;

		public BigNumber(BigInteger value) { this.value = value; }

		public BigNumber(int sign, byte[] magnitude) { value = new BigInteger(sign, magnitude); }

		public BigNumber(byte[] twosComplement) { value = twosComplement.Length == 0 ? BigInteger.Zero : new BigInteger(twosComplement); }

		public BigNumber(string text, int radix) { value = new BigInteger(text, radix); }

		public byte[] ToByteArray() { return value.ToByteArray(); }

		public int GetBitLength() { return value.Abs().BitLength; }

		public string tI(int radix) { return value.ToString(radix); }

		public string ToRadixString(int radix) { return tI(radix); }

		internal BigInteger Value { get { return value; } }

		public BigNumber ModPow(BigNumber exponent, BigNumber modulus) { return new BigNumber(value.ModPow(exponent.value, modulus.value)); }
	}

	/// <summary>
	/// A public key as SshClientSession compares them (Equals on the key's SSH blob); the key
	/// materials derive from it.
	/// </summary>
	internal abstract class PublicKeyMaterial
	{
		internal byte[] Blob;

		public override bool Equals(object other)
		{
			PublicKeyMaterial key = other as PublicKeyMaterial;
			return key != null && ByteUtil.BytesEqual(Blob, key.Blob);
		}

		public override int GetHashCode() { return Blob == null ? 0 : Blob.Length; }
	}

	/// <summary>RSA public key: GetModulus modulus, GetExponent public exponent.</summary>
	internal class RsaPublicKeyMaterial : PublicKeyMaterial
	{
		internal BigNumber Modulus, Exponent;
		public BigNumber GetModulus() { return Modulus; }
		public BigNumber GetExponent() { return Exponent; }
	}

	/// <summary>RSA private key: GetModulus modulus, GetPrivateExponent private exponent.</summary>
	internal class RsaKeyMaterial
	{
		internal BigNumber Modulus, PrivateExponent;
		public BigNumber GetModulus() { return Modulus; }
		public BigNumber GetPrivateExponent() { return PrivateExponent; }
	}

	/// <summary>RSA private key with its CRT values: GetPublicExponent public exponent, GetP p, GetQ q, GetDP dp, GetDQ dq, GetInverseQ q^-1 mod p.</summary>
	internal class RsaPrivateKeyMaterial : RsaKeyMaterial
	{
		internal BigNumber PublicExponent, P, Q, DP, DQ, InverseQ;
		public BigNumber GetPublicExponent() { return PublicExponent; }
		public BigNumber GetP() { return P; }
		public BigNumber GetQ() { return Q; }
		public BigNumber GetDP() { return DP; }
		public BigNumber GetDQ() { return DQ; }
		public BigNumber GetInverseQ() { return InverseQ; }
	}

	/// <summary>DSA domain: GetP p, GetQ q, GetG g.</summary>
	internal class DsaParameters
	{
		internal BigNumber P, Q, G;
		public BigNumber GetP() { return P; }
		public BigNumber GetQ() { return Q; }
		public BigNumber GetG() { return G; }
	}

	/// <summary>DSA public key: GetY y, GetDomain the domain.</summary>
	internal class DsaPublicKeyMaterial : PublicKeyMaterial
	{
		internal BigNumber Y;
		internal DsaParameters Domain;
		public BigNumber GetY() { return Y; }
		public DsaParameters GetDomain() { return Domain; }
	}

	/// <summary>DSA private key: GetX x, GetDomain the domain.</summary>
	internal class DsaKeyMaterial
	{
		internal BigNumber X;
		internal DsaParameters Domain;
		public BigNumber GetX() { return X; }
		public DsaParameters GetDomain() { return Domain; }
	}

	/// <summary>Elliptic-curve public key (NIST curve index and point).</summary>
	internal class EcPublicKeyMaterial : PublicKeyMaterial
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
	internal class EdPublicKeyMaterial : PublicKeyMaterial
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
			return BigIntegers.AsUnsignedByteArray(size, new BigInteger(1, mpint));
		}
	}

	/// <summary>
	/// The NIST prime curves P-256, P-384 and P-521 (the package's curves): key pairs for ECDH (H
	/// chooses the curve, xM makes a pair), the shared secret (q), point decoding (O), coordinate
	/// size (G) and the check of ECDSA signatures over r || s (Verify); aS tells an Edwards-curve key.
	/// </summary>
	internal sealed class CurveHelper
	{
		private static readonly string[] Names = { "P-256", "P-384", "P-521" };

		private int curve;

		private static ECDomainParameters Domain(int index) { return new ECDomainParameters(ECNamedCurveTable.GetByName(Names[index])); }

		private static ECPublicKeyParameters Point(EcdsaKey key)
		{
			ECDomainParameters domain = Domain(key.U);
			return new ECPublicKeyParameters(domain.Curve.CreatePoint(new BigInteger(1, key.B), new BigInteger(1, key.J)), domain);
		}

		/// <summary>Chooses the curve (0 P-256, 1 P-384, 2 P-521).</summary>
		public void H(int index) { curve = index; }

		/// <summary>Size in bytes of a coordinate on the curve.</summary>
		public static int G(int index) { return index == 0 ? 32 : index == 1 ? 48 : 66; }

		public static bool aS(EcdsaKey key) { return key != null && key.U == 3; }

		/// <summary>A new key pair on the chosen curve.</summary>
		public EcdsaKey xM(bool withPrivate)
		{
			ECKeyPairGenerator generator = new ECKeyPairGenerator();
			generator.Init(new ECKeyGenerationParameters(Domain(curve), new SecureRandom()));
			AsymmetricCipherKeyPair pair = generator.GenerateKeyPair();
			Org.BouncyCastle.Math.EC.ECPoint point = ((ECPublicKeyParameters)pair.Public).Q;
			EcdsaKey key = new EcdsaKey();
			key.U = curve;
			key.B = point.AffineXCoord.GetEncoded();
			key.J = point.AffineYCoord.GetEncoded();
			key.u = withPrivate ? BigIntegers.AsUnsignedByteArray(G(curve), ((ECPrivateKeyParameters)pair.Private).D) : null;
			return key;
		}

		/// <summary>Splits an encoded point (04 || X || Y) into its coordinates.</summary>
		public static void O(byte[] encoded, ref byte[] x, ref byte[] y)
		{
			int offset = encoded.Length - x.Length - y.Length;
			Array.Copy(encoded, offset, x, 0, x.Length);
			Array.Copy(encoded, offset + x.Length, y, 0, y.Length);
		}

		/// <summary>The ECDH shared secret: the X coordinate of the private scalar times the peer's point (which must be on the curve).</summary>
		public static byte[] q(byte[] privateKey, EcdsaKey peer, bool reserved)
		{
			ECDHBasicAgreement agreement = new ECDHBasicAgreement();
			agreement.Init(new ECPrivateKeyParameters(new BigInteger(1, privateKey), Domain(peer.U)));
			return BigIntegers.AsUnsignedByteArray(agreement.GetFieldSize(), agreement.CalculateAgreement(Point(peer)));
		}

		/// <summary>Signs the data with the key's private scalar: r || s, each a coordinate long (deterministic k, RFC 6979).</summary>
		public static byte[] Sign(EcdsaKey key, byte[] data)
		{
			int size = G(key.U);
			HashAlgorithm hash = key.U == 0 ? (HashAlgorithm)SHA256.Create() : key.U == 1 ? (HashAlgorithm)SHA384.Create() : SHA512.Create();
			ECDsaSigner signer = new ECDsaSigner(new HMacDsaKCalculator(key.U == 0 ? (IDigest)new Org.BouncyCastle.Crypto.Digests.Sha256Digest() : key.U == 1 ? new Org.BouncyCastle.Crypto.Digests.Sha384Digest() : new Org.BouncyCastle.Crypto.Digests.Sha512Digest()));
			signer.Init(true, new ECPrivateKeyParameters(new BigInteger(1, key.u), Domain(key.U)));
			BigInteger[] rs = signer.GenerateSignature(hash.ComputeHash(data));
			return Arrays.Concatenate(BigIntegers.AsUnsignedByteArray(size, rs[0]), BigIntegers.AsUnsignedByteArray(size, rs[1]));
		}

		/// <summary>Checks an ECDSA signature (r || s, each a coordinate long) over the data.</summary>
		public static bool Verify(EcdsaKey key, byte[] signature, byte[] data)
		{
			int size = G(key.U);
			ECDsaSigner signer = new ECDsaSigner();
			try { signer.Init(false, Point(key)); }
			catch (ArgumentException) { return false; }
			HashAlgorithm hash = key.U == 0 ? (HashAlgorithm)SHA256.Create() : key.U == 1 ? (HashAlgorithm)SHA384.Create() : SHA512.Create();
			return signer.VerifySignature(hash.ComputeHash(data), new BigInteger(1, ByteUtil.CopyRange(signature, 0, size)), new BigInteger(1, ByteUtil.CopyRange(signature, size, size)));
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
			blob.WriteString("ssh-ed25519");
			blob.WriteBinaryString(key.B);
		}
	}

	/// <summary>Writes an ecdsa-sha2-nistpNNN public key blob.</summary>
	internal static class EcPublicBlobWriter
	{
		public static void y(EcdsaKey key, SshPacket blob)
		{
			string curve = key.U == 0 ? "nistp256" : key.U == 1 ? "nistp384" : "nistp521";
			blob.WriteString("ecdsa-sha2-" + curve);
			blob.WriteString(curve);
			blob.WriteBinaryString(key.K(false));
		}
	}

	/// <summary>A key operation the key can't do (a key without its private part).</summary>
	internal class KeyOperationException : Exception
	{
		public KeyOperationException(string message) : base(message) { }
	}

	/// <summary>
	/// A key or certificate of the SSH layer: a public key blob (store type 10, the server's host
	/// key), an X.509 certificate (the x509v3 host keys) or the client's key from a key store
	/// (SSHClientCert). GetKeyType gives the key type (1 RSA, 2 DSA, 3 ECDSA, 4 Ed25519),
	/// GetPublicKey the public key, GetPrivateKey the private key (a store's key only),
	/// HasPrivateKey whether there is one, f the fingerprint, z and rr the subject and issuer.
	/// </summary>
	internal class HostKey
	{
		private readonly byte[] blob;
		private readonly PublicKeyMaterial publicKey;
		private readonly int keyType;
		private readonly string subject = "";
		private readonly string issuer = "";
		private readonly byte[] encoded;
		private readonly IPublicKey privateKey;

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
			packet.WriteString("ssh-rsa");
			packet.WriteBinaryString(new BigNumber(1, parameters.Exponent).ToByteArray());
			packet.WriteBinaryString(new BigNumber(1, parameters.Modulus).ToByteArray());
			blob = packet.ToArray();
			publicKey = ReadBlob(blob, out keyType);
		}

		/// <summary>
		/// A key from a store: type 10 is an SSH public key blob; the others are read by the key-file
		/// reader (CertificateStore: PEM, OpenSSH, PuTTY, XML keys), which is handed a file's bytes
		/// Base64-wrapped (its file formats 6, 8, 13, 14, 16) and a blob as it stands.
		/// </summary>
		public HostKey(int storeType, byte[] store, string password, string subjectName)
		{
			if (storeType == CertStoreType.SshPublicKeyBlob)
			{
				blob = store;
				publicKey = ReadBlob(blob, out keyType);
				return;
			}
			if (storeType == CertStoreType.PemKeyFile || storeType == CertStoreType.PublicKeyFile || storeType == CertStoreType.SshPublicKeyFile || storeType == CertStoreType.PpkFile || storeType == CertStoreType.XmlFile)
			{
				store = Encoding.ASCII.GetBytes(Convert.ToBase64String(store));
			}
			ICertificateStore keyStore = new CertificateStore();
			keyStore.Load(storeType, store, password);
			keyType = keyStore.GetKeyAlgorithm();
			subjectName = string.IsNullOrEmpty(subjectName) ? "*" : subjectName;
			privateKey = keyStore.GetPublicKey(subjectName, password);
			ICertificateContext publicPart = keyStore.GetCertificateContext(subjectName, null);
			if (publicPart is RsaPublicKeyParameters)
			{
				var rsa = ((RsaPublicKeyParameters)publicPart).Key;
				publicKey = new RsaPublicKeyMaterial { Modulus = new BigNumber(rsa.Modulus), Exponent = new BigNumber(rsa.Exponent) };
			}
			else if (publicPart is DsaPublicKeyParameters)
			{
				var dsa = ((DsaPublicKeyParameters)publicPart).Key;
				publicKey = new DsaPublicKeyMaterial { Domain = Domain(dsa.Parameters), Y = new BigNumber(dsa.Y) };
			}
			else if (publicPart is EcPublicKeyParameters)
			{
				var q = ((EcPublicKeyParameters)publicPart).Key.Q.Normalize();
				int curve = CurveIndex(((EcPublicKeyParameters)publicPart).Key.Parameters.Curve.FieldSize);
				publicKey = new EcPublicKeyMaterial { Curve = curve, X = BigIntegers.AsUnsignedByteArray(CurveHelper.G(curve), q.AffineXCoord.ToBigInteger()), Y = BigIntegers.AsUnsignedByteArray(CurveHelper.G(curve), q.AffineYCoord.ToBigInteger()) };
			}
		}

		private static DsaParameters Domain(Org.BouncyCastle.Crypto.Parameters.DsaParameters domain)
		{
			return new DsaParameters { P = new BigNumber(domain.P), Q = new BigNumber(domain.Q), G = new BigNumber(domain.G) };
		}

		private static int CurveIndex(int fieldSize) { return fieldSize <= 256 ? 0 : fieldSize <= 384 ? 1 : 2; }

		/// <summary>The SSH key material of the store's private key (null for a public key).</summary>
		private object PrivateMaterial()
		{
			if (privateKey is RsaPrivateKeyParameters)
			{
				var rsa = ((RsaPrivateKeyParameters)privateKey).Key;
				return new RsaPrivateKeyMaterial { Modulus = new BigNumber(rsa.Modulus), PrivateExponent = new BigNumber(rsa.Exponent), PublicExponent = new BigNumber(rsa.PublicExponent), P = new BigNumber(rsa.P), Q = new BigNumber(rsa.Q), DP = new BigNumber(rsa.DP), DQ = new BigNumber(rsa.DQ), InverseQ = new BigNumber(rsa.QInv) };
			}
			if (privateKey is DsaPrivateKeyParameters)
			{
				var dsa = ((DsaPrivateKeyParameters)privateKey).Key;
				return new DsaKeyMaterial { X = new BigNumber(dsa.X), Domain = Domain(dsa.Parameters) };
			}
			if (privateKey is EcPrivateKeyParameters)
			{
				var ec = ((EcPrivateKeyParameters)privateKey).Key;
				int curve = CurveIndex(ec.Parameters.Curve.FieldSize);
				return new EcKeyMaterial { Curve = curve, D = BigIntegers.AsUnsignedByteArray(CurveHelper.G(curve), ec.D) };
			}
			return null;
		}

		private static PublicKeyMaterial ReadBlob(byte[] data, out int type)
		{
			SshPacket reader = new SshPacket(data);
			string algorithm = reader.ReadString();
			PublicKeyMaterial key;
			if (algorithm == "ssh-rsa")
			{
				RsaPublicKeyMaterial rsa = new RsaPublicKeyMaterial();
				rsa.Exponent = new BigNumber(reader.ReadBinaryString());
				rsa.Modulus = new BigNumber(reader.ReadBinaryString());
				key = rsa; type = 1;
			}
			else if (algorithm == "ssh-dss")
			{
				DsaPublicKeyMaterial dsa = new DsaPublicKeyMaterial();
				dsa.Domain = new DsaParameters();
				dsa.Domain.P = new BigNumber(reader.ReadBinaryString());
				dsa.Domain.Q = new BigNumber(reader.ReadBinaryString());
				dsa.Domain.G = new BigNumber(reader.ReadBinaryString());
				dsa.Y = new BigNumber(reader.ReadBinaryString());
				key = dsa; type = 2;
			}
			else if (algorithm.StartsWith("ecdsa-sha2-nistp"))
			{
				EcPublicKeyMaterial ec = new EcPublicKeyMaterial();
				string curve = reader.ReadString();
				ec.Curve = curve == "nistp256" ? 0 : curve == "nistp384" ? 1 : 2;
				byte[] point = reader.ReadBinaryString();
				ec.X = new byte[CurveHelper.G(ec.Curve)];
				ec.Y = new byte[CurveHelper.G(ec.Curve)];
				CurveHelper.O(point, ref ec.X, ref ec.Y);
				key = ec; type = 3;
			}
			else if (algorithm == "ssh-ed25519")
			{
				EdPublicKeyMaterial ed = new EdPublicKeyMaterial();
				ed.Key = reader.ReadBinaryString();
				key = ed; type = 4;
			}
			else
			{
				throw new SshException(1032, "Unknown public key algorithm: " + algorithm);
			}
			key.Blob = data;
			return key;
		}

		public int GetKeyType() { return keyType; }
		public PublicKeyMaterial GetPublicKey() { return publicKey; }
		public object GetPrivateKey() { return PrivateMaterial(); }
		public bool HasPrivateKey() { return privateKey != null; }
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

using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities;
using BcDsaPrivate = Org.BouncyCastle.Crypto.Parameters.DsaPrivateKeyParameters;
using BcDsaPublic = Org.BouncyCastle.Crypto.Parameters.DsaPublicKeyParameters;
using BcDsaDomain = Org.BouncyCastle.Crypto.Parameters.DsaParameters;
using BcEcPrivate = Org.BouncyCastle.Crypto.Parameters.ECPrivateKeyParameters;
using BcEcPublic = Org.BouncyCastle.Crypto.Parameters.ECPublicKeyParameters;
using BcRsaPrivate = Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters;
using BcRsaPublic = Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters;
using BcName = Org.BouncyCastle.Asn1.X509.X509Name;
using BcCertificate = Org.BouncyCastle.Asn1.X509.X509CertificateStructure;
using BcPublicKeyInfo = Org.BouncyCastle.Asn1.X509.SubjectPublicKeyInfo;

namespace SshTransport
{
	/// <summary>Base of the key-file reader (CertificateStore): EmptyBytes, the empty byte array.</summary>
	internal class CryptoConstants
	{
		public static readonly byte[] EmptyBytes = new byte[0];
		public static readonly byte[] byt = EmptyBytes;

		protected internal CryptoConstants(object owner) { }

		/// <summary>Whether a failed bind to the any-port is passed over (no: it is reported).</summary>
		public static bool V() { return false; }

		/// <summary>Readies the component for a new exchange (the socket layer drops the last error).</summary>
		protected internal virtual void GetReuseSslSession() { }
	}

	/// <summary>What the SSH layer asks a key store (CertificateStore) for: load a store, the key's algorithm (1 RSA, 2 DSA, 3 EC), its private part (GetPublicKey) and public part (GetCertificateContext).</summary>
	internal interface ICertificateStore
	{
		void Load(int format, byte[] data, string passphrase);
		int GetKeyAlgorithm();
		IPublicKey GetPublicKey(string alias, string password);
		ICertificateContext GetCertificateContext(string alias, byte[] data);
	}

	/// <summary>The private part of a key (as IKeyPair.GetPrivateKey gives it), DER-encoded by GetEncoded.</summary>
	internal interface IPublicKey
	{
		byte[] GetEncoded();
	}

	/// <summary>The public part of a key or certificate, DER-encoded by GetEncoded.</summary>
	internal interface ICertificateContext
	{
		byte[] GetEncoded();
	}

	/// <summary>A key read from a store: its private part (null for a public key), public part, algorithm (1 RSA, 2 DSA, 3 EC) and size in bits.</summary>
	internal interface IKeyPair
	{
		IPublicKey GetPrivateKey();
		ICertificateContext GetPublicKey();
		int GetAlgorithm();
		int GetKeySize();
	}

	/// <summary>Takes each certificate of a store: PEM text, subject, issuer, serial number, whether it holds a key.</summary>
	internal interface ICertificateVisitor
	{
		void Visit(byte[] pem, string subject, string issuer, string serialNumber, bool hasKey);
	}

	/// <summary>A PEM-armoured certificate of a chain.</summary>
	internal class PemCertificate
	{
		public readonly byte[] Data;

		public PemCertificate(byte[] pem) { Data = pem; }

		/// <summary>The type of the certificate's key: 1 RSA, 2 DSA, 3 EC (0 another).</summary>
		public int CO()
		{
			var info = BcCertificate.GetInstance(CryptoHelper.DecodePem(Data)).SubjectPublicKeyInfo;
			switch (CryptoHelper.GetKeyAlgorithmName(info))
			{
				case "RSA_RSA": return 1;
				case "X957_DSA": return 2;
				case "IdEcPublicKey": return 3;
			}
			return 0;
		}
	}

	/// <summary>The store's list (an ArrayList with Size and GetAt).</summary>
	internal class ObjectList2 : ArrayList
	{
		public ObjectList2() { }
		public ObjectList2(int capacity) : base(capacity) { }

		public int Size() { return Count; }
		public object GetAt(int index) { return this[index]; }
		public int K() { return Count; }
		public object S(int index) { return this[index]; }
		public void c(int index) { RemoveAt(index); }
	}

	/// <summary>A certificate of a store, under its alias.</summary>
	internal class StoreEntry
	{
		public Certificate Certificate;
		public string Alias = "";
		public bool IsKeyEntry;
		public int Usage;
	}

	/// <summary>What a certificate search found: the encoded certificate or key and its details.</summary>
	internal class CertificateResult
	{
		private byte[] encoded = CryptoConstants.EmptyBytes;
		internal string KeyAlgorithm = "", NotBefore = "", NotAfter = "", Issuer = "", Alias = "", SerialNumber = "", SignatureAlgorithm = "", Subject = "", Version = "";
		internal string Md5 = "", Sha1 = "", Sha256 = "";
		internal int KeySize, Usage;
		internal bool HasPrivateKey;
		internal ObjectList2 Extensions = new ObjectList2();

		public byte[] GetEncoded() { return encoded; }
		public void SetEncoded(byte[] value) { encoded = value; }
		public void SetKeyAlgorithm(string value) { KeyAlgorithm = value; }
		public void SetMd5(string value) { Md5 = value; }
		public void SetSha1(string value) { Sha1 = value; }
		public void SetSha256(string value) { Sha256 = value; }
		public void SetKeySize(int value) { KeySize = value; }
		public void SetNotBefore(string value) { NotBefore = value; }
		public void SetNotAfter(string value) { NotAfter = value; }
		public void SetExtensions(ObjectList2 value) { Extensions = value; }
		public void SetIssuer(string value) { Issuer = value; }
		public void SetAlias(string value) { Alias = value; }
		public void SetSerialNumber(string value) { SerialNumber = value; }
		public void SetSignatureAlgorithm(string value) { SignatureAlgorithm = value; }
		public void SetSubject(string value) { Subject = value; }
		public void SetVersion(string value) { Version = value; }
		public void SetUsage(int value) { Usage = value; }
		public void SetHasPrivateKey(bool value) { HasPrivateKey = value; }
	}

	/// <summary>An X.509 certificate: Load reads its DER, Structure gives its fields.</summary>
	internal class Certificate
	{
		public CertificateStructure Structure;

		public void Load(byte[] der)
		{
			try { Structure = new CertificateStructure(BcCertificate.GetInstance(der)); }
			catch (Exception ex) { throw new CryptoWrapException(ex, 271, "Invalid certificate: " + ex.Message); }
		}

		public byte[] GetEncoded() { return Structure.Asn.GetDerEncoded(); }
	}

	/// <summary>The X.509 version (0 for V1 ... 2 for V3).</summary>
	internal class VersionNumber
	{
		public int Number;
	}

	/// <summary>The fields of an X.509 certificate as the store reads them, over the package's certificate structure.</summary>
	internal class CertificateStructure
	{
		internal sealed class Field<T> { public T Value; public DateTimeKind Kind = DateTimeKind.Utc; }
		internal sealed class NameField { public BcName Name; }
		internal sealed class ValidityField { public Field<DateTime> NotBefore, NotAfter; }
		internal sealed class ExtensionsField { public bool IsPresent; public byte[] Data; }
		internal sealed class AlgorithmField { public DerObjectIdentifier Algorithm; }
		internal sealed class TbsFields
		{
			public ValidityField Validity = new ValidityField();
			public ExtensionsField Extensions = new ExtensionsField();
			public NameField Issuer = new NameField(), Subject = new NameField();
			public BcPublicKeyInfo SubjectPublicKeyInfo;
			public Field<byte[]> SerialNumber = new Field<byte[]>();
			public Field<VersionNumber> Version = new Field<VersionNumber>();
		}

		internal readonly BcCertificate Asn;
		public readonly TbsFields TbsCertificate = new TbsFields();
		public readonly AlgorithmField SignatureAlgorithm = new AlgorithmField();

		public CertificateStructure(BcCertificate asn)
		{
			Asn = asn;
			var tbs = asn.TbsCertificate;
			TbsCertificate.Validity.NotBefore = new Field<DateTime> { Value = tbs.StartDate.ToDateTime() };
			TbsCertificate.Validity.NotAfter = new Field<DateTime> { Value = tbs.EndDate.ToDateTime() };
			TbsCertificate.Extensions.IsPresent = tbs.Extensions != null;
			TbsCertificate.Extensions.Data = tbs.Extensions == null ? null : tbs.Extensions.GetDerEncoded();
			TbsCertificate.Issuer.Name = tbs.Issuer;
			TbsCertificate.Subject.Name = tbs.Subject;
			TbsCertificate.SubjectPublicKeyInfo = tbs.SubjectPublicKeyInfo;
			TbsCertificate.SerialNumber.Value = tbs.SerialNumber.Value.ToByteArrayUnsigned();
			TbsCertificate.Version.Value = new VersionNumber { Number = tbs.Version - 1 };
			SignatureAlgorithm.Algorithm = asn.SignatureAlgorithm.Algorithm;
		}
	}

	/// <summary>The extensions of a certificate (DER of its Extensions field).</summary>
	internal class CertificateExtension
	{
		internal Org.BouncyCastle.Asn1.X509.X509Extensions Extensions;

		public void Load(byte[] der) { Extensions = Org.BouncyCastle.Asn1.X509.X509Extensions.GetInstance(Asn1Object.FromByteArray(der)); }
	}

	/// <summary>The private part of an RSA key; GetEncoded gives PKCS#1 RSAPrivateKey.</summary>
	internal class RsaPrivateKeyParameters : IPublicKey
	{
		internal readonly BcRsaPrivate Key;
		public RsaPrivateKeyParameters(BcRsaPrivate key) { Key = key; }
		public byte[] GetEncoded()
		{
			return new RsaPrivateKeyStructure(Key.Modulus, Key.PublicExponent, Key.Exponent, Key.P, Key.Q, Key.DP, Key.DQ, Key.QInv).GetDerEncoded();
		}
	}

	/// <summary>The public part of an RSA key; GetEncoded gives PKCS#1 RSAPublicKey.</summary>
	internal class RsaPublicKeyParameters : ICertificateContext
	{
		internal readonly BcRsaPublic Key;
		public RsaPublicKeyParameters(BcRsaPublic key) { Key = key; }
		public byte[] GetEncoded() { return new Org.BouncyCastle.Asn1.X509.RsaPublicKeyStructure(Key.Modulus, Key.Exponent).GetDerEncoded(); }
	}

	/// <summary>The private part of a DSA key; GetEncoded gives the OpenSSL DSA private key sequence.</summary>
	internal class DsaPrivateKeyParameters : IPublicKey
	{
		internal readonly BcDsaPrivate Key;
		internal readonly BcDsaPublic Public;
		public DsaPrivateKeyParameters(BcDsaPrivate key, BcDsaPublic publicKey) { Key = key; Public = publicKey; }
		public byte[] GetEncoded()
		{
			BcDsaDomain p = Key.Parameters;
			return new DerSequence(new DerInteger(0), new DerInteger(p.P), new DerInteger(p.Q), new DerInteger(p.G), new DerInteger(Public.Y), new DerInteger(Key.X)).GetDerEncoded();
		}
	}

	/// <summary>The public part of a DSA key; GetEncoded gives SubjectPublicKeyInfo.</summary>
	internal class DsaPublicKeyParameters : ICertificateContext
	{
		internal readonly BcDsaPublic Key;
		public DsaPublicKeyParameters(BcDsaPublic key) { Key = key; }
		public byte[] GetEncoded() { return Org.BouncyCastle.X509.SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(Key).GetDerEncoded(); }
	}

	/// <summary>The private part of an EC key; GetEncoded gives SEC1 ECPrivateKey.</summary>
	internal class EcPrivateKeyParameters : IPublicKey
	{
		internal readonly BcEcPrivate Key;
		internal readonly BcEcPublic Public;
		public EcPrivateKeyParameters(BcEcPrivate key, BcEcPublic publicKey) { Key = key; Public = publicKey; }
		public byte[] GetEncoded()
		{
			Asn1Encodable curve = Key.PublicKeyParamSet != null ? (Asn1Encodable)Key.PublicKeyParamSet : new X962Parameters(new X9ECParameters(Key.Parameters.Curve, new X9ECPoint(Key.Parameters.G, false), Key.Parameters.N, Key.Parameters.H));
			return new ECPrivateKeyStructure(Key.Parameters.N.BitLength, Key.D, new DerBitString(Public.Q.GetEncoded(false)), curve).GetDerEncoded();
		}
	}

	/// <summary>The public part of an EC key; GetEncoded gives SubjectPublicKeyInfo.</summary>
	internal class EcPublicKeyParameters : ICertificateContext
	{
		internal readonly BcEcPublic Key;
		public EcPublicKeyParameters(BcEcPublic key) { Key = key; }
		public byte[] GetEncoded() { return Org.BouncyCastle.X509.SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(Key).GetDerEncoded(); }
	}

	/// <summary>
	/// A key of a store: the key classes below read their format and hand the package's key
	/// parameters to Set, which keeps the private and public parts (the public part is worked out
	/// from the private one where the format holds only that).
	/// </summary>
	internal abstract class KeyPairBase : IKeyPair
	{
		private IPublicKey privateKey;
		private ICertificateContext publicKey;
		private int algorithm;
		private int keySize;
		protected readonly string Password;

		protected KeyPairBase(string password) { Password = password; }

		protected void Set(AsymmetricKeyParameter key)
		{
			if (key is BcRsaPrivate)
			{
				var rsa = (BcRsaPrivate)key;
				Set(new BcRsaPublic(false, rsa.Modulus, rsa.PublicExponent), rsa);
			}
			else if (key is BcDsaPrivate)
			{
				var dsa = (BcDsaPrivate)key;
				Set(new BcDsaPublic(dsa.Parameters.G.ModPow(dsa.X, dsa.Parameters.P), dsa.Parameters), dsa);
			}
			else if (key is BcEcPrivate)
			{
				var ec = (BcEcPrivate)key;
				var q = ec.Parameters.G.Multiply(ec.D).Normalize();
				Set(ec.PublicKeyParamSet != null ? new BcEcPublic("EC", q, ec.PublicKeyParamSet) : new BcEcPublic(q, ec.Parameters), ec);
			}
			else
			{
				Set(key, null);
			}
		}

		protected void Set(AsymmetricKeyParameter publicPart, AsymmetricKeyParameter privatePart)
		{
			if (publicPart is BcRsaPublic)
			{
				algorithm = 1;
				keySize = ((BcRsaPublic)publicPart).Modulus.BitLength;
				publicKey = new RsaPublicKeyParameters((BcRsaPublic)publicPart);
				if (privatePart != null) privateKey = new RsaPrivateKeyParameters((BcRsaPrivate)privatePart);
			}
			else if (publicPart is BcDsaPublic)
			{
				algorithm = 2;
				keySize = ((BcDsaPublic)publicPart).Parameters.P.BitLength;
				publicKey = new DsaPublicKeyParameters((BcDsaPublic)publicPart);
				if (privatePart != null) privateKey = new DsaPrivateKeyParameters((BcDsaPrivate)privatePart, (BcDsaPublic)publicPart);
			}
			else if (publicPart is BcEcPublic)
			{
				algorithm = 3;
				keySize = ((BcEcPublic)publicPart).Parameters.Curve.FieldSize;
				publicKey = new EcPublicKeyParameters((BcEcPublic)publicPart);
				if (privatePart != null) privateKey = new EcPrivateKeyParameters((BcEcPrivate)privatePart, (BcEcPublic)publicPart);
			}
			else
			{
				throw new CryptoWrapException(271, "Cannot open certificate store: unsupported key type.");
			}
		}

		protected void SetRsa(byte[] modulus, byte[] exponent, byte[] d, byte[] p, byte[] q, byte[] inverseQ)
		{
			BigInteger n = new BigInteger(1, modulus), e = new BigInteger(1, exponent);
			if (d == null || p == null || q == null)
			{
				Set(new BcRsaPublic(false, n, e), null);
				return;
			}
			BigInteger dd = new BigInteger(1, d), pp = new BigInteger(1, p), qq = new BigInteger(1, q);
			BigInteger qInv = inverseQ != null ? new BigInteger(1, inverseQ) : qq.ModInverse(pp);
			Set(new BcRsaPrivate(n, e, dd, pp, qq, dd.Mod(pp.Subtract(BigInteger.One)), dd.Mod(qq.Subtract(BigInteger.One)), qInv));
		}

		protected void SetDsa(byte[] p, byte[] q, byte[] g, byte[] y, byte[] x)
		{
			var domain = new BcDsaDomain(new BigInteger(1, p), new BigInteger(1, q), new BigInteger(1, g));
			if (x == null) Set(new BcDsaPublic(new BigInteger(1, y), domain), null);
			else Set(new BcDsaPrivate(new BigInteger(1, x), domain));
		}

		protected void SetEc(string curveOid, Org.BouncyCastle.Math.EC.ECPoint point, BigInteger d)
		{
			var oid = new DerObjectIdentifier(curveOid);
			if (d == null) Set(new BcEcPublic("EC", point, oid), null);
			else Set(new BcEcPublic("EC", point, oid), new BcEcPrivate("EC", d, oid));
		}

		/// <summary>True when the DER holds PKCS#8 or SubjectPublicKeyInfo (an algorithm sequence at the index) rather than a bare key.</summary>
		protected static bool HasAlgorithm(byte[] der, int index)
		{
			Asn1Sequence sequence = Asn1Sequence.GetInstance(der);
			return sequence.Count > index && sequence[index] is Asn1Sequence;
		}

		protected static BigInteger Integer(Asn1Sequence sequence, int index) { return DerInteger.GetInstance(sequence[index]).Value; }

		public IPublicKey GetPrivateKey() { return privateKey; }
		public ICertificateContext GetPublicKey() { return publicKey; }
		public int GetAlgorithm() { return algorithm; }
		public int GetKeySize() { return keySize; }
	}

	/// <summary>An RSA key from the framework's parameters (XML keys, OpenSSH private keys).</summary>
	internal class RsaKey : KeyPairBase
	{
		public RsaKey(RSAParameters parameters, string password) : base(password)
		{
			SetRsa(parameters.Modulus, parameters.Exponent, parameters.D, parameters.P, parameters.Q, parameters.InverseQ);
		}
	}

	/// <summary>A DSA key from the framework's parameters (XML keys, OpenSSH private keys).</summary>
	internal class DsaKey : KeyPairBase
	{
		public DsaKey(DSAParameters parameters, string password) : base(password)
		{
			SetDsa(parameters.P, parameters.Q, parameters.G, parameters.Y, parameters.X);
		}
	}

	/// <summary>An RSA private key: PKCS#1 RSAPrivateKey or PKCS#8.</summary>
	internal class RsaPrivateKey : KeyPairBase
	{
		public RsaPrivateKey(byte[] der, string password) : base(password)
		{
			if (HasAlgorithm(der, 1)) Set(PrivateKeyFactory.CreateKey(der));
			else
			{
				var rsa = RsaPrivateKeyStructure.GetInstance(der);
				Set(new BcRsaPrivate(rsa.Modulus, rsa.PublicExponent, rsa.PrivateExponent, rsa.Prime1, rsa.Prime2, rsa.Exponent1, rsa.Exponent2, rsa.Coefficient));
			}
		}
	}

	/// <summary>A DSA private key: the OpenSSL sequence (0, p, q, g, y, x) or PKCS#8.</summary>
	internal class DsaPrivateKey : KeyPairBase
	{
		public DsaPrivateKey(byte[] der, string password) : base(password)
		{
			if (HasAlgorithm(der, 1)) { Set(PrivateKeyFactory.CreateKey(der)); return; }
			Asn1Sequence s = Asn1Sequence.GetInstance(der);
			Set(new BcDsaPrivate(Integer(s, 5), new BcDsaDomain(Integer(s, 1), Integer(s, 2), Integer(s, 3))));
		}
	}

	/// <summary>An EC private key: SEC1 ECPrivateKey with a named curve.</summary>
	internal class EcPrivateKey : KeyPairBase
	{
		public EcPrivateKey(byte[] der, string password) : base(password)
		{
			ECPrivateKeyStructure ec = ECPrivateKeyStructure.GetInstance(Asn1Sequence.GetInstance(der));
			DerObjectIdentifier curve = ec.Parameters as DerObjectIdentifier;
			if (curve == null) throw new CryptoWrapException(271, "Cannot open certificate store: only named curves are supported.");
			Set(new BcEcPrivate("EC", ec.GetKey(), curve));
		}
	}

	/// <summary>An EC private key in PKCS#8.</summary>
	internal class EcPrivateKeyPkcs8 : KeyPairBase
	{
		public EcPrivateKeyPkcs8(byte[] der, string password) : base(password) { Set(PrivateKeyFactory.CreateKey(der)); }
	}

	/// <summary>An RSA public key: PKCS#1 RSAPublicKey or SubjectPublicKeyInfo.</summary>
	internal class RsaPublicKey : KeyPairBase
	{
		public RsaPublicKey(byte[] der, string password) : base(password)
		{
			if (HasAlgorithm(der, 0)) Set(PublicKeyFactory.CreateKey(der), null);
			else
			{
				var rsa = Org.BouncyCastle.Asn1.X509.RsaPublicKeyStructure.GetInstance(Asn1Sequence.GetInstance(der));
				Set(new BcRsaPublic(false, rsa.Modulus, rsa.PublicExponent), null);
			}
		}
	}

	/// <summary>A DSA public key in SubjectPublicKeyInfo.</summary>
	internal class DsaPublicKey : KeyPairBase
	{
		public DsaPublicKey(byte[] der, string password) : base(password) { Set(PublicKeyFactory.CreateKey(der), null); }
	}

	/// <summary>An EC public key in SubjectPublicKeyInfo.</summary>
	internal class EcPublicKey : KeyPairBase
	{
		public EcPublicKey(byte[] der, string password) : base(password) { Set(PublicKeyFactory.CreateKey(der), null); }
	}

	/// <summary>An SSH2 ssh-rsa public key blob (after its algorithm name): e, n.</summary>
	internal class SshRsaPublicKey : KeyPairBase
	{
		public SshRsaPublicKey(ByteWriter reader, string password) : base(password)
		{
			byte[] e = reader.ReadBytes();
			SetRsa(reader.ReadBytes(), e, null, null, null, null);
		}
	}

	/// <summary>An SSH2 ssh-dss public key blob (after its algorithm name): p, q, g, y.</summary>
	internal class SshDsaPublicKey : KeyPairBase
	{
		public SshDsaPublicKey(ByteWriter reader, string password) : base(password)
		{
			SetDsa(reader.ReadBytes(), reader.ReadBytes(), reader.ReadBytes(), reader.ReadBytes(), null);
		}
	}

	/// <summary>An SSH2 ecdsa-sha2-* public key blob (after its algorithm name): curve name, point.</summary>
	internal class SshEcdsaPublicKey : KeyPairBase
	{
		public SshEcdsaPublicKey(ByteWriter reader, string password) : base(password)
		{
			string oid = EcCurves.GetCurveOid(reader.ReadString());
			SetEc(oid, EcCurves.DecodePoint(reader.ReadBytes(), oid), null);
		}
	}

	/// <summary>An OpenSSH ecdsa-sha2-nistp* private key: curve, point and private scalar.</summary>
	internal class EcdsaSshKey : KeyPairBase
	{
		public EcdsaSshKey(string curveOid, Org.BouncyCastle.Math.EC.ECPoint point, BigNumber privateValue, string password) : base(password)
		{
			SetEc(curveOid, point, privateValue.Value);
		}
	}

	/// <summary>A PuTTY (PPK) RSA key: public blob e, n; private blob d, p, q, iqmp.</summary>
	internal class OpenSshRsaPublicKey : KeyPairBase
	{
		public OpenSshRsaPublicKey(ByteWriter publicReader, ByteWriter privateReader, string password) : base(password)
		{
			byte[] e = publicReader.ReadBytes(), n = publicReader.ReadBytes();
			SetRsa(n, e, privateReader.ReadBytes(), privateReader.ReadBytes(), privateReader.ReadBytes(), privateReader.ReadBytes());
		}
	}

	/// <summary>A PuTTY (PPK) DSA key: public blob p, q, g, y; private blob x.</summary>
	internal class OpenSshDsaPublicKey : KeyPairBase
	{
		public OpenSshDsaPublicKey(ByteWriter publicReader, ByteWriter privateReader, string password) : base(password)
		{
			SetDsa(publicReader.ReadBytes(), publicReader.ReadBytes(), publicReader.ReadBytes(), publicReader.ReadBytes(), privateReader.ReadBytes());
		}
	}

	/// <summary>
	/// A decrypted "SSH2 ENCRYPTED PRIVATE KEY" (ssh.com) RSA key: its length, then e, d, n, u, p, q
	/// as ssh.com integers (bit count, then the bytes).
	/// </summary>
	internal class SshRsaPrivateKey : KeyPairBase
	{
		public SshRsaPrivateKey(byte[] data, string password) : base(password)
		{
			ByteWriter r = new ByteWriter(data);
			r.ReadInt();
			byte[] e = r.ReadBitInteger(), d = r.ReadBitInteger(), n = r.ReadBitInteger(), u = r.ReadBitInteger(), p = r.ReadBitInteger(), q = r.ReadBitInteger();
			SetRsa(n, e, d, p, q, u);
		}
	}

	/// <summary>A decrypted ssh.com DSA key: its length, a zero, then p, g, q, y, x.</summary>
	internal class SshDsaPrivateKey : KeyPairBase
	{
		public SshDsaPrivateKey(byte[] data, string password) : base(password)
		{
			ByteWriter r = new ByteWriter(data);
			r.ReadInt();
			r.ReadInt();
			byte[] p = r.ReadBitInteger(), g = r.ReadBitInteger(), q = r.ReadBitInteger(), y = r.ReadBitInteger(), x = r.ReadBitInteger();
			SetDsa(p, q, g, y, x);
		}
	}

	/// <summary>A decrypted ssh.com EC key: its layout is not known here, so it is refused.</summary>
	internal class SshEcPrivateKey : KeyPairBase
	{
		public SshEcPrivateKey(byte[] data, string password) : base(password)
		{
			throw new CryptoWrapException(271, "Cannot open certificate store: ssh.com EC private keys are not supported.");
		}
	}

	/// <summary>
	/// A byte buffer the key readers read SSH fields from (ReadInt big-endian, ReadBytes and
	/// ReadString length-prefixed, ReadCString up to a zero, ReadRaw a count); Reset empties it and
	/// Write appends, after which reading starts again at the beginning.
	/// </summary>
	internal class ByteWriter
	{
		private MemoryStream buffer = new MemoryStream();
		private int position;

		public ByteWriter() { }
		public ByteWriter(byte[] data) { Write(data, 0, data.Length); }

		/// <summary>Writes a 16-bit big-endian number (WriteUInt16), a byte (WriteByte), bytes as they are (WriteBytes); ToArray gives what was written.</summary>
		public void WriteUInt16(int value) { buffer.WriteByte((byte)(value >> 8)); buffer.WriteByte((byte)value); }
		public void WriteByte(int value) { buffer.WriteByte((byte)value); }
		public void WriteBytes(byte[] data) { Write(data, 0, data.Length); }
		public byte[] ToArray() { return buffer.ToArray(); }

		public void Reset() { buffer = new MemoryStream(); position = 0; }

		public void Write(byte[] data, int offset, int count) { buffer.Write(data, offset, count); }

		public byte[] ReadRaw(int count)
		{
			if (count < 0 || position + count > buffer.Length) throw new CryptoWrapException(271, "Unexpected end of key data.");
			byte[] result = new byte[count];
			Array.Copy(buffer.GetBuffer(), position, result, 0, count);
			position += count;
			return result;
		}

		public int ReadInt()
		{
			byte[] b = ReadRaw(4);
			return (b[0] << 24) | (b[1] << 16) | (b[2] << 8) | b[3];
		}

		public byte[] ReadBytes() { return ReadRaw(ReadInt()); }

		public string ReadString() { return Encoding.UTF8.GetString(ReadBytes()); }

		public string ReadCString()
		{
			int end = position;
			byte[] data = buffer.GetBuffer();
			while (end < buffer.Length && data[end] != 0) end++;
			string result = Encoding.ASCII.GetString(ReadRaw(end - position));
			if (position < buffer.Length) position++;
			return result;
		}

		/// <summary>An ssh.com integer: its size in bits, then its bytes.</summary>
		public byte[] ReadBitInteger() { return ReadRaw((ReadInt() + 7) / 8); }
	}

	/// <summary>The NIST curves of OpenSSH keys by SSH name, and their points.</summary>
	internal static class EcCurves
	{
		public static string GetCurveOid(string name)
		{
			switch (name)
			{
				case "nistp256": return "1.2.840.10045.3.1.7";
				case "nistp384": return "1.3.132.0.34";
				case "nistp521": return "1.3.132.0.35";
			}
			throw new CryptoWrapException(271, "Cannot open certificate store: unknown curve " + name + ".");
		}

		public static Org.BouncyCastle.Math.EC.ECPoint DecodePoint(byte[] encoded, string curveOid)
		{
			return ECNamedCurveTable.GetByOid(new DerObjectIdentifier(curveOid)).Curve.DecodePoint(encoded);
		}
	}

	/// <summary>A match of one of the key patterns: Success, Group(n) (null when the group took no part), NextMatch.</summary>
	internal class KeyDataReader
	{
		private Match match;

		public KeyDataReader(Match match) { this.match = match; }

		public bool Success() { return match.Success; }

		public string Group(int index) { return match.Groups[index].Success ? match.Groups[index].Value : null; }

		public bool NextMatch()
		{
			match = match.NextMatch();
			return match.Success;
		}
	}

	/// <summary>A pattern of the key formats; Match gives a KeyDataReader.</summary>
	internal class KeyPattern
	{
		private readonly Regex regex;

		public KeyPattern(string pattern, RegexOptions options) { regex = new Regex(pattern, options | RegexOptions.CultureInvariant); }

		public KeyDataReader Match(string text) { return new KeyDataReader(regex.Match(text)); }
	}

	/// <summary>Minimal XML tree of the XML key formats (RSAKeyValue, DSAKeyValue, X509Data).</summary>
	internal class XmlKeyNode
	{
		private readonly XmlElement element;

		public XmlKeyNode(XmlElement element) { this.element = element; }

		public bool IsNamed(string name) { return element.LocalName == name; }

		public int ChildCount() { return Children().Count; }

		public XmlKeyNode GetChild(int index) { return new XmlKeyNode((XmlElement)Children()[index]); }

		public XmlKeyNode FindChild(string name)
		{
			foreach (XmlElement child in Children()) if (child.LocalName == name) return new XmlKeyNode(child);
			return null;
		}

		public string GetText() { return element.InnerText.Trim(); }

		private ArrayList Children()
		{
			ArrayList children = new ArrayList();
			foreach (XmlNode node in element.ChildNodes) if (node is XmlElement) children.Add(node);
			return children;
		}
	}

	/// <summary>Reads an XML key document; Root is its document element.</summary>
	internal class XmlKeyReader
	{
		private bool ignoreWhitespace;
		public XmlKeyNode Root;

		public XmlKeyReader(object owner, object syncRoot) { }

		public void SetOption(bool value) { ignoreWhitespace = value; }

		public void Parse(string text)
		{
			XmlDocument document = new XmlDocument();
			document.PreserveWhitespace = !ignoreWhitespace;
			document.XmlResolver = null;
			document.LoadXml(text);
			Root = new XmlKeyNode(document.DocumentElement);
		}
	}

	/// <summary>
	/// Walks DER: a reader starts at the top value; Read steps into it; Child(i) gives the i-th
	/// value of the current level; GetOid, GetOctets and GetInt give the first value of that kind
	/// at the node or among its children; ChildBytes(i) the octets of the i-th value.
	/// </summary>
	internal class DerReader
	{
		private readonly Asn1Encodable node;
		private Asn1Encodable[] level;

		public DerReader(byte[] data)
		{
			node = Asn1Object.FromByteArray(data);
			level = new Asn1Encodable[] { node };
		}

		private DerReader(Asn1Encodable item)
		{
			node = item;
			level = Elements(item);
		}

		public void Read() { level = Elements(node); }

		public DerReader Child(int index) { return new DerReader(At(index)); }

		public byte[] ChildBytes(int index) { return Asn1OctetString.GetInstance(At(index)).GetOctets(); }

		public string GetOid() { return ((DerObjectIdentifier)First<DerObjectIdentifier>()).Id; }

		public byte[] GetOctets() { return ((Asn1OctetString)First<Asn1OctetString>()).GetOctets(); }

		public int GetInt() { return ((DerInteger)First<DerInteger>()).IntValueExact; }

		private Asn1Encodable At(int index)
		{
			if (index >= level.Length) throw new CryptoWrapException(271, "Unexpected end of DER data.");
			return level[index];
		}

		private object First<T>()
		{
			if (node is T) return node;
			foreach (Asn1Encodable item in level) if (item is T) return item;
			throw new CryptoWrapException(271, "Unexpected DER data.");
		}

		private static Asn1Encodable[] Elements(Asn1Encodable item)
		{
			Asn1Sequence sequence = item as Asn1Sequence;
			if (sequence == null) return new Asn1Encodable[0];
			Asn1Encodable[] result = new Asn1Encodable[sequence.Count];
			for (int i = 0; i < result.Length; i++) result[i] = sequence[i];
			return result;
		}
	}

	/// <summary>The framework's hash and cipher objects by name.</summary>
	internal static class CryptoApi
	{
		public static HashAlgorithm CreateHash(string name) { return CryptoUtil.CreateHash(name.ToUpperInvariant()); }

		public static byte[] GetHash(HashAlgorithm hash) { return hash.Hash; }

		public static SymmetricAlgorithm CreateSymmetric(string name)
		{
			SymmetricAlgorithm algorithm = SymmetricAlgorithm.Create(name.ToUpperInvariant() == "AES" ? "Rijndael" : name);
			if (algorithm == null) throw new CryptographicException("Unknown cipher: " + name);
			return algorithm;
		}

		public static void SetMode(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }

		public static void SetPadding(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }

		/// <summary>The cipher of a TLS suite by name: AES, 3DES, DES, RC4, AES-GCM.</summary>
		public static SymmetricAlgorithm LJ(string name)
		{
			switch (name)
			{
				case "AES": return Aes.Create();
				case "3DES": return TripleDES.Create();
				case "DES": return DES.Create();
				case "RC4": return new StreamCipher();
				case "AES-GCM": return new AeadCipher();
			}
			return null;
		}

		public static void P(SymmetricAlgorithm algorithm, CipherMode mode) { SetMode(algorithm, mode); }
		public static void V(SymmetricAlgorithm algorithm, PaddingMode padding) { SetPadding(algorithm, padding); }
		public static void j(SymmetricAlgorithm algorithm, byte[] iv) { algorithm.IV = iv; }
		public static void q(SymmetricAlgorithm algorithm, byte[] key) { algorithm.Key = key; }
		public static byte[] Ls(SymmetricAlgorithm algorithm) { return algorithm.IV; }
		public static int LF(HashEngine hash) { return hash.HashSize; }
		public static void U(HashEngine hash, byte[] key) { hash.SetKey(key); }
		public static byte[] Lo(HashEngine hash) { return hash.Hash; }
	}

	/// <summary>bcrypt_hash of OpenSSH's bcrypt KDF (passphrase-protected openssh-key-v1 keys): no package here serves it, so such keys are refused.</summary>
	internal static class HmacHelper
	{
		public static void BcryptHash(byte[] passwordHash, byte[] saltHash, byte[] output)
		{
			throw new CryptoWrapException(271, "Failed to decode OpenSSH private key: passphrase-protected (bcrypt) keys are not supported.");
		}
	}

	/// <summary>Array copies of the key readers.</summary>
	internal static partial class CollectionHelper
	{
		public static void Copy(byte[] source, int sourceIndex, byte[] target, int targetIndex, int count) { Array.Copy(source, sourceIndex, target, targetIndex, count); }
		public static void w(NameMap map, object key, object value) { map[key] = value; }
		public static object A(NameMap map, object key) { return key == null ? null : map[key]; }
	}

	/// <summary>Dates as the store writes them.</summary>
	internal static class DateFormatter
	{
		public static string Format(DateTime value, string format) { return value.ToString(format, CultureInfo.InvariantCulture); }
	}

	/// <summary>Text and byte helpers of the key-file reader.</summary>
	internal static partial class StringHelper
	{
		public static string GetString(byte[] data) { return data == null ? "" : Encoding.UTF8.GetString(data); }
		public static string ToText(byte[] data) { return GetString(data); }
		public static string ToAsciiString(byte[] data) { return data == null ? "" : Encoding.ASCII.GetString(data); }
		public static byte[] ToBytes(string text) { return text == null ? CryptoConstants.EmptyBytes : Encoding.UTF8.GetBytes(text); }
		public static bool IsEmpty(string text) { return text == null || text.Trim().Length == 0; }
		public static bool KP(string text) { return string.IsNullOrEmpty(text); }
		public static string D(byte[] data) { return GetString(data); }
		public static string LD(byte[] data, string encoding) { return Encoding.GetEncoding(encoding).GetString(data); }
		public static byte[] i(byte[] data, int offset, int count) { byte[] part = new byte[count]; Array.Copy(data, offset, part, 0, count); return part; }
		public static string[] r(string value, string separator, bool trim) { return Split(value, separator, trim); }

		/// <summary>A number in hex, at least bytes*2 digits, upper or lower case.</summary>
		public static string c(long value, int bytes, bool upper) { return value.ToString((upper ? "X" : "x") + (bytes * 2), CultureInfo.InvariantCulture); }
		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		public static byte[] FromBase64(string text) { return Convert.FromBase64String(text.Trim()); }
		/// <summary>The bytes of Base64 text as they stand (the key decoder decodes them).</summary>
		public static byte[] FromBase64Text(string text) { return Encoding.ASCII.GetBytes(text.Trim()); }
		public static string ToHex(byte[] data) { return Org.BouncyCastle.Utilities.Encoders.Hex.ToHexString(data).ToUpperInvariant(); }
		public static string NewId() { return Guid.NewGuid().ToString("N"); }
		public static byte[] CloneBytes(byte[] data) { return data == null ? null : (byte[])data.Clone(); }

		public static string[] Split(string value, string separator, bool trim)
		{
			string[] parts = value.Split(new[] { separator }, StringSplitOptions.None);
			if (trim) for (int i = 0; i < parts.Length; i++) parts[i] = parts[i].Trim();
			return parts;
		}

		/// <summary>The bytes of hex text, at least size bytes (zeros after).</summary>
		public static byte[] HexToBytes(int size, byte[] hexText)
		{
			byte[] bytes = Org.BouncyCastle.Utilities.Encoders.Hex.Decode(Encoding.ASCII.GetString(hexText).Trim());
			if (bytes.Length >= size) return bytes;
			byte[] result = new byte[size];
			Array.Copy(bytes, result, bytes.Length);
			return result;
		}

		public static bool BytesEqual(byte[] a, byte[] b) { return a != null && b != null && Arrays.AreEqual(a, b); }

		public static byte[] ToPem(byte[] der, string label)
		{
			StringBuilder text = new StringBuilder("-----BEGIN " + label + "-----\n");
			string body = Convert.ToBase64String(der);
			for (int i = 0; i < body.Length; i += 64) text.Append(body, i, Math.Min(64, body.Length - i)).Append('\n');
			text.Append("-----END " + label + "-----\n");
			return Encoding.ASCII.GetBytes(text.ToString());
		}
	}

	/// <summary>
	/// The key-file reader's helpers: the PEM, SSH2, PuTTY and header patterns, Base64 and PEM
	/// decoding, the key decryptions (OpenSSL PEM headers, ssh.com, PuTTY, PKCS#8 PBES2), key pairs
	/// and self-signed certificates, and the certificate field readers. The key maths are the
	/// package's (BouncyCastle.Cryptography).
	/// </summary>
	internal static class CryptoHelper
	{
		/// <summary>
		/// A PEM block: 3 its type (for keys "... KEY", for certificates "CERTIFICATE"), 5 the key
		/// label ("RSA PRIVATE", "OPENSSH PRIVATE", "PUBLIC" ...), 7 PRIVATE or PUBLIC, 8 the header
		/// lines, 9 the Base64 body. An RFC 4716 block ("---- BEGIN SSH2 ... KEY ----") has no type.
		/// </summary>
		public static readonly KeyPattern PemPattern = new KeyPattern(
			@"-----BEGIN (?:(?<3>(?<5>(?:[A-Z0-9]+ )*?(?<7>PRIVATE|PUBLIC)) KEY)|(?:X509 |TRUSTED )?(?<3>CERTIFICATE))-----\s*(?<8>(?:[A-Za-z][A-Za-z0-9-]*:[^\r\n]*\r?\n)*)(?<9>[A-Za-z0-9+/=\s]*?)-----END [A-Z0-9 ]+-----"
			+ @"|---- BEGIN (?<5>SSH2 (?<7>ENCRYPTED PRIVATE|PUBLIC)) KEY ----\s*(?<8>(?:[A-Za-z][A-Za-z0-9-]*:(?:[^\r\n]*\\\r?\n)*[^\r\n]*\r?\n)*)(?<9>[A-Za-z0-9+/=\s]*?)---- END [A-Z0-9 ]+ ----",
			RegexOptions.None);

		/// <summary>A header line of a PEM block: 1 its name, 2 its value.</summary>
		public static readonly KeyPattern HeaderPattern = new KeyPattern(@"^(?<1>[A-Za-z][A-Za-z0-9-]*):(?<2>(?:[^\r\n]*\\\r?\n)*[^\r\n]*)\r?$", RegexOptions.Multiline);

		/// <summary>An OpenSSH one-line public key: 2 the algorithm, 6 the Base64 blob, 7 the comment.</summary>
		public static readonly KeyPattern Ssh2Pattern = new KeyPattern(@"(?<2>ssh-rsa|ssh-dss|ssh-ed25519|ecdsa-sha2-nistp\d+)\s+(?<6>[A-Za-z0-9+/=]+)(?<7>[^\r\n]*)", RegexOptions.None);

		/// <summary>A PuTTY key file: 2 the algorithm, 3 the encryption, 4 the comment, 6 the public and 8 the private Base64 lines, 9 the MAC.</summary>
		public static readonly KeyPattern PuttyPattern = new KeyPattern(
			@"PuTTY-User-Key-File-(?<1>\d+):\s*(?<2>\S+)\s*Encryption:\s*(?<3>\S+)\s*Comment:(?<4>[^\r\n]*)\s*Public-Lines:\s*(?<5>\d+)\s*(?<6>[A-Za-z0-9+/=\s]+?)\s*Private-Lines:\s*(?<7>\d+)\s*(?<8>[A-Za-z0-9+/=\s]+?)\s*Private-(?:MAC|Hash):\s*(?<9>[0-9a-fA-F]+)",
			RegexOptions.None);

		public static byte[] Base64Decode(string text) { return Convert.FromBase64String(text.Trim()); }

		public static byte[] DecodeBase64(byte[] data) { return Convert.FromBase64String(Encoding.ASCII.GetString(data)); }

		/// <summary>The body of PEM text (or of an RFC 4716 block), or the text as Base64 when it has no armour.</summary>
		public static byte[] DecodePem(byte[] data)
		{
			KeyDataReader match = PemPattern.Match(Encoding.ASCII.GetString(data));
			return match.Success() ? Convert.FromBase64String(match.Group(9)) : DecodeBase64(data);
		}

		public static string ComputeHash(string name, byte[] data) { return Org.BouncyCastle.Utilities.Encoders.Hex.ToHexString(CryptoUtil.CreateHash(name).ComputeHash(data)); }

		public static string NormalizeName(string name) { return name == null ? "" : Regex.Replace(name, @"\s*([,=+])\s*", "$1"); }

		/// <summary>Decrypts a key: ssh.com containers ("none", "3des-cbc") or OpenSSL PEM headers (DES-EDE3-CBC, DES-CBC, AES-128/192/256-CBC); no cipher leaves the data as it is.</summary>
		public static byte[] DecryptKey(byte[] data, string passphrase, string cipher, byte[] iv, bool sshCom)
		{
			if (cipher == null || StringHelper.EqualsIgnoreCase(cipher, "none")) return data;
			byte[] password = StringHelper.ToBytes(passphrase ?? "");
			SymmetricAlgorithm algorithm;
			int keyLength;
			string name = cipher.ToUpperInvariant();
			if (name == "3DES-CBC" || name == "DES-EDE3-CBC") { algorithm = TripleDES.Create(); keyLength = 24; }
			else if (name == "DES-CBC") { algorithm = DES.Create(); keyLength = 8; }
			else if (name.StartsWith("AES-") && name.EndsWith("-CBC")) { algorithm = Aes.Create(); keyLength = int.Parse(name.Substring(4, 3)) / 8; }
			else throw new CryptoWrapException(271, "Cannot open certificate store: unsupported key cipher " + cipher + ".");
			algorithm.Mode = CipherMode.CBC;
			byte[] key;
			if (sshCom)
			{
				// ssh.com: MD5(passphrase) then MD5(passphrase || first hash), zero IV, no padding.
				key = BytesToKey(password, null, keyLength, true);
				iv = new byte[algorithm.BlockSize / 8];
				algorithm.Padding = PaddingMode.None;
			}
			else
			{
				if (iv == null) throw new CryptoWrapException(271, "Cannot open certificate store: the key's DEK-Info has no IV.");
				key = BytesToKey(password, Arrays.CopyOf(iv, 8), keyLength, false);
				algorithm.Padding = PaddingMode.PKCS7;
			}
			try
			{
				using (ICryptoTransform transform = algorithm.CreateDecryptor(key, iv)) return transform.TransformFinalBlock(data, 0, data.Length);
			}
			catch (CryptographicException ex)
			{
				throw new CryptoWrapException(ex, 271, "Cannot open certificate store: the key could not be decrypted (wrong password?).");
			}
		}

		/// <summary>OpenSSL's EVP_BytesToKey with MD5 (one round); ssh.com's variant hashes the passphrase first.</summary>
		private static byte[] BytesToKey(byte[] password, byte[] salt, int length, bool passwordFirst)
		{
			byte[] key = new byte[length];
			byte[] previous = new byte[0];
			int filled = 0;
			using (MD5 md5 = MD5.Create())
			{
				while (filled < length)
				{
					MemoryStream input = new MemoryStream();
					if (passwordFirst) { input.Write(password, 0, password.Length); input.Write(previous, 0, previous.Length); }
					else { input.Write(previous, 0, previous.Length); input.Write(password, 0, password.Length); }
					if (salt != null) input.Write(salt, 0, salt.Length);
					previous = md5.ComputeHash(input.ToArray());
					int count = Math.Min(previous.Length, length - filled);
					Array.Copy(previous, 0, key, filled, count);
					filled += count;
				}
			}
			return key;
		}

		/// <summary>The private blob of a PuTTY key: as it is ("none") or AES-256-CBC with the version 2 key (SHA-1 of a counter and the passphrase).</summary>
		public static byte[] DecryptPuttyKey(byte[] data, string passphrase, string encryption)
		{
			if (StringHelper.EqualsIgnoreCase(encryption, "none")) return data;
			if (!StringHelper.EqualsIgnoreCase(encryption, "aes256-cbc")) throw new CryptoWrapException(271, "Cannot open certificate store: unsupported PPK encryption " + encryption + ".");
			byte[] password = StringHelper.ToBytes(passphrase ?? "");
			byte[] key = new byte[40];
			using (SHA1 sha = SHA1.Create())
			{
				for (int i = 0; i < 2; i++)
				{
					byte[] input = new byte[4 + password.Length];
					input[3] = (byte)i;
					Array.Copy(password, 0, input, 4, password.Length);
					Array.Copy(sha.ComputeHash(input), 0, key, i * 20, 20);
				}
			}
			using (Aes aes = Aes.Create())
			{
				aes.Mode = CipherMode.CBC;
				aes.Padding = PaddingMode.None;
				using (ICryptoTransform transform = aes.CreateDecryptor(Arrays.CopyOf(key, 32), new byte[16])) return transform.TransformFinalBlock(data, 0, data.Length);
			}
		}

		/// <summary>PKCS#8 PBES2: PBKDF2 with HMAC-SHA1, then DES-EDE3-CBC.</summary>
		public static byte[] DecryptPkcs8(byte[] data, string passphrase, string cipher, byte[] salt, bool reserved, string macName, int iterations, byte[] iv)
		{
			byte[] key = new Rfc2898DeriveBytes(StringHelper.ToBytes(passphrase ?? ""), salt, iterations).GetBytes(24);
			using (TripleDES des = TripleDES.Create())
			{
				des.Mode = CipherMode.CBC;
				des.Padding = PaddingMode.PKCS7;
				using (ICryptoTransform transform = des.CreateDecryptor(key, iv)) return transform.TransformFinalBlock(data, 0, data.Length);
			}
		}

		public static AsymmetricCipherKeyPair CreateRsaKey(RsaPrivateKeyParameters privateKey, RsaPublicKeyParameters publicKey) { return new AsymmetricCipherKeyPair(publicKey.Key, privateKey.Key); }

		public static AsymmetricCipherKeyPair CreateDsaKey(DsaPrivateKeyParameters privateKey, DsaPublicKeyParameters publicKey) { return new AsymmetricCipherKeyPair(publicKey.Key, privateKey.Key); }

		public static AsymmetricCipherKeyPair CreateEcKey(EcPrivateKeyParameters privateKey, EcPublicKeyParameters publicKey) { return new AsymmetricCipherKeyPair(publicKey.Key, privateKey.Key); }

		/// <summary>A self-signed certificate of the key pair: subject (and issuer), serial, start (days from today), validity in days, hash name.</summary>
		public static CertificateStructure CreateSelfSigned(object keyPair, string subject, int serial, int startDays, int validDays, object extensions, object issuer, string hashName)
		{
			AsymmetricCipherKeyPair pair = (AsymmetricCipherKeyPair)keyPair;
			string keyName = pair.Private is BcRsaPrivate ? "RSA" : pair.Private is BcDsaPrivate ? "DSA" : "ECDSA";
			var generator = new Org.BouncyCastle.X509.X509V3CertificateGenerator();
			generator.SetSerialNumber(BigInteger.ValueOf(serial));
			generator.SetSubjectDN(new BcName(subject));
			generator.SetIssuerDN(new BcName(subject));
			DateTime start = DateTime.UtcNow.Date.AddDays(startDays);
			generator.SetNotBefore(start);
			generator.SetNotAfter(start.AddDays(validDays));
			generator.SetPublicKey(pair.Public);
			var certificate = generator.Generate(new Asn1SignatureFactory(hashName.Replace("-", "") + "WITH" + keyName, pair.Private));
			return new CertificateStructure(certificate.CertificateStructure);
		}

		public static DateTime ToDateTime(DateTime value, DateTimeKind kind) { return DateTime.SpecifyKind(value, kind); }

		/// <summary>The extensions' OIDs (a trailing " (critical)" for critical ones).</summary>
		public static ObjectList2 ReadExtensions(CertificateExtension extension)
		{
			ObjectList2 result = new ObjectList2();
			foreach (DerObjectIdentifier oid in extension.Extensions.ExtensionOids)
			{
				result.Add(oid.Id + (extension.Extensions.GetExtension(oid).IsCritical ? " (critical)" : ""));
			}
			return result;
		}

		public static string FormatName(BcName name) { return name.ToString(); }

		public static string GetKeyAlgorithmOid(BcPublicKeyInfo info) { return info.Algorithm.Algorithm.Id; }

		/// <summary>The store's names of a key algorithm: RSA_RSA, X957_DSA, IdEcPublicKey (else the OID).</summary>
		public static string GetKeyAlgorithmName(BcPublicKeyInfo info)
		{
			switch (GetKeyAlgorithmOid(info))
			{
				case "1.2.840.113549.1.1.1": return "RSA_RSA";
				case "1.2.840.10040.4.1": return "X957_DSA";
				case "1.2.840.10045.2.1": return "IdEcPublicKey";
			}
			return GetKeyAlgorithmOid(info);
		}

		public static int GetKeySize(BcPublicKeyInfo info)
		{
			AsymmetricKeyParameter key = PublicKeyFactory.CreateKey(info);
			if (key is BcRsaPublic) return ((BcRsaPublic)key).Modulus.BitLength;
			if (key is BcDsaPublic) return ((BcDsaPublic)key).Parameters.P.BitLength;
			if (key is BcEcPublic) return ((BcEcPublic)key).Parameters.Curve.FieldSize;
			return 0;
		}

		public static string GetAlgorithmName(string oid) { return SignerUtilities.GetEncodingName(new DerObjectIdentifier(oid)) ?? oid; }

		public static ICertificateContext CreatePublicKeyContext(BcPublicKeyInfo info)
		{
			AsymmetricKeyParameter key = PublicKeyFactory.CreateKey(info);
			if (key is BcRsaPublic) return new RsaPublicKeyParameters((BcRsaPublic)key);
			if (key is BcDsaPublic) return new DsaPublicKeyParameters((BcDsaPublic)key);
			if (key is BcEcPublic) return new EcPublicKeyParameters((BcEcPublic)key);
			throw new CryptoWrapException(271, "Unsupported public key algorithm " + info.Algorithm.Algorithm.Id + ".");
		}

		/// <summary>True when the issuer's key checks the certificate's signature.</summary>
		public static bool VerifySignature(CertificateStructure certificate, PemCertificate issuer)
		{
			var issuerCertificate = new Org.BouncyCastle.X509.X509Certificate(BcCertificate.GetInstance(DecodePem(issuer.Data)));
			try
			{
				new Org.BouncyCastle.X509.X509Certificate(certificate.Asn).Verify(issuerCertificate.GetPublicKey());
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}
	}
}

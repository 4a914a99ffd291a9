using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math.EC.Rfc8032;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.Utilities.Zlib;

namespace SshTransport
{
	internal static partial class CryptoUtil
	{
		/// <summary>A hash algorithm by name (SHA1, SHA256, SHA384, SHA512, MD5).</summary>
		public static HashAlgorithm CreateHash(string name)
		{
			HashAlgorithm hash = (HashAlgorithm)CryptoConfig.CreateFromName(name);
			if (hash == null) throw new CryptographicException("Unknown hash algorithm: " + name);
			return hash;
		}

		/// <summary>An HMAC by its SSH name without dashes (hmacsha1, hmacmd5, hmacsha256, hmacsha512, hmacripemd160).</summary>
		public static KeyedHashAlgorithm CreateHmac(string name)
		{
			switch (name.ToLowerInvariant())
			{
				case "hmacsha1": return new HMACSHA1();
				case "hmacmd5": return new HMACMD5();
				case "hmacsha256": return new HMACSHA256();
				case "hmacsha384": return new HMACSHA384();
				case "hmacsha512": return new HMACSHA512();
				case "hmacripemd160": return new HMACRIPEMD160();
			}
			throw new CryptographicException("Unknown MAC algorithm: " + name);
		}

		/// <summary>The managed implementation of an HMAC (the framework's are managed).</summary>
		public static KeyedHashAlgorithm CreateManagedHmac(string name, bool managed) { return CreateHmac(name); }

		public static void SetKey(KeyedHashAlgorithm mac, byte[] key) { mac.Key = key; }
		public static int GetHashSize(HashAlgorithm hash) { return hash.HashSize; }
		public static byte[] GetHash(KeyedHashAlgorithm mac) { return mac.Hash; }

		/// <summary>
		/// A block cipher by its SSH name without the mode (aes128, aes192, aes256, 3des) or with it
		/// (aes256-cbc, 3des-cbc).
		/// </summary>
		public static SymmetricAlgorithm CreateCipher(string name)
		{
			string cipher = name.EndsWith("-cbc") ? name.Substring(0, name.Length - 4) : name;
			if (cipher.StartsWith("aes"))
			{
				SymmetricAlgorithm aes = new AesManaged();
				aes.KeySize = int.Parse(cipher.Substring(3));
				return aes;
			}
			if (cipher == "3des") return TripleDES.Create();
			throw new SshException(1005, "Cipher not supported in this build: " + name);
		}

		/// <summary>The managed implementation of a block cipher.</summary>
		public static SymmetricAlgorithm CreateManagedCipher(string name, bool managed) { return CreateCipher(name); }

		public static void SetMode(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }
		public static void SetPadding(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }
		public static int GetInputBlockSize(ICryptoTransform transform) { return transform.InputBlockSize; }

		/// <summary>Fills a range with random bytes.</summary>
		public static void FillRandom(byte[] data, int offset, int count)
		{
			byte[] random = RandomBytes(count);
			Array.Copy(random, 0, data, offset, count);
		}

		/// <summary>Unsigned big-endian bytes as an mpint body (a leading zero when the top bit is set).</summary>
		public static byte[] ToMpint(byte[] unsigned) { return new BigNumber(1, unsigned).ToByteArray(); }

		/// <summary>The key-pair generator of the ECDH key exchange.</summary>
		public static object CreateKeyPairGenerator(string kind) { return new CurveHelper(); }

		/// <summary>
		/// Checks a signature with the key's parameters: RSA (PKCS#1 v1.5 with the named hash), DSA
		/// (SHA-1, r || s), ECDSA (r || s, the curve's hash) or Ed25519 (no hash name).
		/// </summary>
		public static bool Verify(object keyParameters, byte[] signature, byte[] data, string hashName)
		{
			if (keyParameters is RSAParameters)
			{
				using (var rsa = new RSACryptoServiceProvider())
				{
					rsa.ImportParameters((RSAParameters)keyParameters);
					return rsa.VerifyData(data, CryptoConfig.MapNameToOID(hashName ?? "SHA1") != null ? (object)(hashName ?? "SHA1") : "SHA1", signature);
				}
			}
			if (keyParameters is DSAParameters)
			{
				using (var dsa = new DSACryptoServiceProvider())
				{
					dsa.ImportParameters((DSAParameters)keyParameters);
					return dsa.VerifyData(data, signature);
				}
			}
			if (keyParameters is EcdsaKey)
			{
				byte[] publicKey = ((EcdsaKey)keyParameters).B;
				if (hashName == null) return publicKey != null && publicKey.Length == 32 && signature != null && signature.Length == 64 && Ed25519.Verify(signature, 0, publicKey, 0, data, 0, data.Length);
				return CurveHelper.Verify((EcdsaKey)keyParameters, signature, data);
			}
			throw new SshException(1031, "Unknown key type.");
		}

		/// <summary>Signs the data with the key's private parameters (as Verify checks).</summary>
		public static byte[] Sign(object keyParameters, byte[] data, string hashName)
		{
			if (keyParameters is RSAParameters)
			{
				using (var rsa = new RSACryptoServiceProvider())
				{
					rsa.ImportParameters((RSAParameters)keyParameters);
					return rsa.SignData(data, hashName ?? "SHA1");
				}
			}
			if (keyParameters is DSAParameters)
			{
				using (var dsa = new DSACryptoServiceProvider())
				{
					dsa.ImportParameters((DSAParameters)keyParameters);
					return dsa.SignData(data);
				}
			}
			if (keyParameters is EcdsaKey && ((EcdsaKey)keyParameters).u != null && !CurveHelper.aS((EcdsaKey)keyParameters))
			{
				return CurveHelper.Sign((EcdsaKey)keyParameters, data);
			}
			// A host key read from a blob has no private part (HostKey.GetPrivateKey), and Ed25519 store keys are not read.
			throw new KeyOperationException("The key has no private part.");
		}
	}

	/// <summary>
	/// What the SSH layer can use here: GetInstance gives the provider; SupportsCipher tells a cipher family (AES, 3DES),
	/// SupportsKeyType a key type (RSA, DSA, ECC), SupportsMac an HMAC (HMACSHA1, HMACMD5, HMACSHA256, HMACSHA512,
	/// HMACRIPEMD160) that the framework serves.
	/// </summary>
	internal class CryptoProvider
	{
		private static readonly CryptoProvider instance = new CryptoProvider();

		public static CryptoProvider GetInstance() { return instance; }

		public bool SupportsCipher(string cipher) { return cipher == "AES" || cipher == "3DES"; }
		public bool SupportsKeyType(string keyType) { return keyType == "RSA" || keyType == "DSA" || keyType == "ECC"; }
		public bool SupportsMac(string mac)
		{
			return mac == "HMACSHA1" || mac == "HMACMD5" || mac == "HMACSHA256" || mac == "HMACSHA512" || mac == "HMACRIPEMD160";
		}
	}

	/// <summary>The provider of the managed algorithm implementations (the framework's serve here).</summary>
	internal class ManagedCryptoProvider : CryptoProvider
	{
	}

	/// <summary>Option of a packet cipher (q: use the ChaCha20 variant of the SSH AEAD cipher).</summary>
	internal interface ICipherConfig
	{
		void q(bool value);
	}

	/// <summary>
	/// The AEAD cipher of the aes-gcm@openssh.com packets (Create()): the key, the nonce, the
	/// additional data, the tag size in bits, the tag a decryption must match. The
	/// ChaCha20-Poly1305 variant (Create(dfe)) is not offered (CryptoProvider reports it unavailable).
	/// </summary>
	internal class SymmetricCipher
	{
		public const int dfe = 1;

		internal byte[] Key;
		internal byte[] Nonce;
		internal byte[] Aad = new byte[0];
		internal byte[] ExpectedTag;
		internal int TagBits = 128;

		public static SymmetricCipher Create() { return new SymmetricCipher(); }

		public static SymmetricCipher Create(int kind)
		{
			throw new CryptographicException("ChaCha20-Poly1305 is not available in this build.");
		}

		public void SetKey(byte[] key) { Key = (byte[])key.Clone(); }
		public void SetNonce(byte[] nonce) { Nonce = nonce == null ? null : (byte[])nonce.Clone(); }
		public void SetAad(byte[] aad) { Aad = (byte[])aad.Clone(); }
		public void SetExpectedTag(byte[] tag) { ExpectedTag = (byte[])tag.Clone(); }
		public void SetTagBits(int bits) { TagBits = bits; }
		public int GetTagBits() { return TagBits; }

		public CipherTransform CreateEncryptor() { return new CipherTransform(this, true); }
		public CipherTransform CreateDecryptor() { return new CipherTransform(this, false); }
	}

	/// <summary>
	/// One AES-GCM operation (the package's GCM mode): TransformFinalBlock encrypts or decrypts the
	/// body (a decryption checks the tag); GetTag gives the tag of an encryption.
	/// </summary>
	internal class CipherTransform
	{
		private readonly SymmetricCipher cipher;
		private readonly bool encrypt;
		private byte[] tag;

		public CipherTransform(SymmetricCipher cipher, bool encrypt)
		{
			this.cipher = cipher;
			this.encrypt = encrypt;
		}

		public byte[] TransformFinalBlock(byte[] input, int offset, int count)
		{
			GcmBlockCipher gcm = new GcmBlockCipher(new AesEngine());
			gcm.Init(encrypt, new AeadParameters(new KeyParameter(cipher.Key), cipher.TagBits, cipher.Nonce, cipher.Aad));
			byte[] data = encrypt ? ByteUtil.CopyRange(input, offset, count) : Arrays.Concatenate(ByteUtil.CopyRange(input, offset, count), cipher.ExpectedTag);
			byte[] output = new byte[gcm.GetOutputSize(data.Length)];
			int length = gcm.ProcessBytes(data, 0, data.Length, output, 0);
			gcm.DoFinal(output, length);
			tag = gcm.GetMac();
			return ByteUtil.CopyRange(output, 0, count);
		}

		public byte[] GetTag() { return tag; }
	}

	/// <summary>
	/// The Poly1305 authenticator of the ChaCha20-Poly1305 packets, which this build does not offer
	/// (see SymmetricCipher.Create(int)).
	/// </summary>
	internal class MessageAuthenticator
	{
		public void j() { throw new CryptographicException("ChaCha20-Poly1305 is not available in this build."); }
		public void E(byte[] key, byte[] nonce, long counter) { j(); }
		public void b(byte[] data) { j(); }
	}

	/// <summary>
	/// The zlib compressor of SSH packets (the package's deflate, raw: the SSH layer writes the
	/// zlib header): each Process compresses the input and ends it with a sync flush, so a packet
	/// ends on a byte boundary; the window is kept across packets.
	/// </summary>
	internal sealed class DeflateCompressor : CompressionStream
	{
		private readonly ZStream deflater = new ZStream();

		public DeflateCompressor()
		{
			Bits = new CompressionBuffer();
			Reset();
			deflater.deflateInit(DefaultLevel, true);
		}

		public override int Process(byte[] buffer, int offset, int count)
		{
			if (State != 3) return 0;
			deflater.next_in = InputBuffer;
			deflater.next_in_index = InputOffset;
			deflater.avail_in = InputEnd - InputOffset;
			deflater.next_out = buffer;
			deflater.next_out_index = offset;
			deflater.avail_out = count;
			deflater.deflate(JZlib.Z_SYNC_FLUSH);
			InputOffset = deflater.next_in_index;
			State = deflater.avail_out == 0 ? 3 : 0;
			return count - deflater.avail_out;
		}
	}

	/// <summary>
	/// The zlib decompressor of SSH packets (the package's inflate, raw: the SSH layer reads the
	/// zlib header): ReadOutput takes a packet's compressed bytes, Read gives the decompressed ones,
	/// GetAvailable the bytes still to give. The window is kept across packets.
	/// </summary>
	internal sealed class InflateDecompressor
	{
		private readonly ZStream inflater = new ZStream();
		private readonly System.IO.MemoryStream pending = new System.IO.MemoryStream();
		private int pendingRead;

		public InflateDecompressor() { inflater.inflateInit(true); }

		public void ReadOutput(byte[] data, int offset, int count)
		{
			byte[] chunk = new byte[16384];
			inflater.next_in = data;
			inflater.next_in_index = offset;
			inflater.avail_in = count;
			int status;
			do
			{
				inflater.next_out = chunk;
				inflater.next_out_index = 0;
				inflater.avail_out = chunk.Length;
				status = inflater.inflate(JZlib.Z_SYNC_FLUSH);
				if (status != JZlib.Z_OK && status != JZlib.Z_BUF_ERROR && status != JZlib.Z_STREAM_END) throw new SshException(1016, "Invalid compressed data: " + inflater.msg);
				pending.Write(chunk, 0, chunk.Length - inflater.avail_out);
			}
			while (status == JZlib.Z_OK && (inflater.avail_in > 0 || inflater.avail_out == 0));
		}

		public int Read(byte[] buffer, int offset, int count)
		{
			byte[] data = pending.GetBuffer();
			int available = (int)pending.Length - pendingRead;
			int copied = Math.Min(count, available);
			Array.Copy(data, pendingRead, buffer, offset, copied);
			pendingRead += copied;
			if (pendingRead == pending.Length) { pending.SetLength(0); pendingRead = 0; }
			return copied;
		}

		public int GetAvailable() { return (int)pending.Length - pendingRead; }
	}
}

using System;
using System.Security.Cryptography;

namespace SshTransport
{
	internal static partial class CryptoUtil
	{
		/// <summary>A hash algorithm by name (SHA1, SHA256, SHA384, SHA512, MD5).</summary>
		public static HashAlgorithm V(string name)
		{
			HashAlgorithm hash = (HashAlgorithm)CryptoConfig.CreateFromName(name);
			if (hash == null) throw new CryptographicException("Unknown hash algorithm: " + name);
			return hash;
		}

		/// <summary>An HMAC by its SSH name without dashes (hmacsha1, hmacmd5, hmacsha256, hmacsha512, hmacripemd160).</summary>
		public static KeyedHashAlgorithm b(string name)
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
		public static KeyedHashAlgorithm hd(string name, bool managed) { return b(name); }

		public static void hk(KeyedHashAlgorithm mac, byte[] key) { mac.Key = key; }
		public static int w(HashAlgorithm hash) { return hash.HashSize; }
		public static byte[] K(KeyedHashAlgorithm mac) { return mac.Hash; }

		/// <summary>
		/// A block cipher by its SSH name without the mode (aes128, aes192, aes256, 3des) or with it
		/// (aes256-cbc, 3des-cbc).
		/// </summary>
		public static SymmetricAlgorithm l(string name)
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
		public static SymmetricAlgorithm hw(string name, bool managed) { return l(name); }

		public static void f(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }
		public static void X(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }
		public static int i(ICryptoTransform transform) { return transform.InputBlockSize; }

		/// <summary>Fills a range with random bytes.</summary>
		public static void U(byte[] data, int offset, int count)
		{
			byte[] random = ME(count);
			Array.Copy(random, 0, data, offset, count);
		}

		/// <summary>Unsigned big-endian bytes as an mpint body (a leading zero when the top bit is set).</summary>
		public static byte[] MK(byte[] unsigned) { return new BigNumber(1, unsigned).P(); }

		/// <summary>The key-pair generator of the ECDH key exchange.</summary>
		public static object z(string kind) { return new CurveHelper(); }

		/// <summary>
		/// Checks a signature with the key's parameters: RSA (PKCS#1 v1.5 with the named hash), DSA
		/// (SHA-1, r || s), ECDSA (r || s, the curve's hash) or Ed25519 (no hash name).
		/// </summary>
		public static bool S(object keyParameters, byte[] signature, byte[] data, string hashName)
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
				if (hashName == null) return Ed25519.Verify(((EcdsaKey)keyParameters).B, signature, data);
				return CurveHelper.Verify((EcdsaKey)keyParameters, signature, data);
			}
			throw new SshException(1031, "Unknown key type.");
		}

		/// <summary>Signs the data with the key's private parameters (as S checks).</summary>
		public static byte[] l(object keyParameters, byte[] data, string hashName)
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
			// Keys are read here without their private part (HostKey.rT), so no curve key signs.
			throw new KeyOperationException("The key has no private part.");
		}
	}

	/// <summary>
	/// What the SSH layer can use here: H gives the provider; f tells a cipher family (AES, 3DES),
	/// j a key type (RSA, DSA, ECC), E an HMAC (HMACSHA1, HMACMD5, HMACSHA256, HMACSHA512,
	/// HMACRIPEMD160) that the framework serves.
	/// </summary>
	internal class CryptoProvider
	{
		private static readonly CryptoProvider instance = new CryptoProvider();

		public static CryptoProvider H() { return instance; }

		public bool f(string cipher) { return cipher == "AES" || cipher == "3DES"; }
		public bool j(string keyType) { return keyType == "RSA" || keyType == "DSA" || keyType == "ECC"; }
		public bool E(string mac)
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
	/// The AEAD cipher of the aes-gcm@openssh.com packets (K): xF the key, xs the nonce, U the
	/// additional data, n and V the tag size in bits, X the tag a decryption must match. The
	/// ChaCha20-Poly1305 variant (V(dfe)) is not offered (CryptoProvider reports it unavailable).
	/// </summary>
	internal class SymmetricCipher
	{
		public const int dfe = 1;

		internal byte[] Key;
		internal byte[] Nonce;
		internal byte[] Aad = new byte[0];
		internal byte[] ExpectedTag;
		internal int TagBits = 128;

		public static SymmetricCipher K() { return new SymmetricCipher(); }

		public static SymmetricCipher V(int kind)
		{
			throw new CryptographicException("ChaCha20-Poly1305 is not available in this build.");
		}

		public void xF(byte[] key) { Key = (byte[])key.Clone(); }
		public void xs(byte[] nonce) { Nonce = nonce == null ? null : (byte[])nonce.Clone(); }
		public void U(byte[] aad) { Aad = (byte[])aad.Clone(); }
		public void X(byte[] tag) { ExpectedTag = (byte[])tag.Clone(); }
		public void n(int bits) { TagBits = bits; }
		public int V() { return TagBits; }

		public CipherTransform CreateEncryptor() { return new CipherTransform(this, true); }
		public CipherTransform CreateDecryptor() { return new CipherTransform(this, false); }
	}

	/// <summary>
	/// One AES-GCM operation (NIST SP 800-38D, 96-bit nonce): TransformFinalBlock encrypts or
	/// decrypts the body (a decryption checks the tag first); MB gives the tag of an encryption.
	/// </summary>
	internal class CipherTransform
	{
		private readonly SymmetricCipher cipher;
		private readonly bool encrypt;
		private readonly ICryptoTransform aes;
		private byte[] tag;

		public CipherTransform(SymmetricCipher cipher, bool encrypt)
		{
			this.cipher = cipher;
			this.encrypt = encrypt;
			AesManaged algorithm = new AesManaged();
			algorithm.Mode = CipherMode.ECB;
			algorithm.Padding = PaddingMode.None;
			aes = algorithm.CreateEncryptor(cipher.Key, null);
		}

		private byte[] Block(byte[] input)
		{
			byte[] output = new byte[16];
			aes.TransformBlock(input, 0, 16, output, 0);
			return output;
		}

		public byte[] TransformFinalBlock(byte[] input, int offset, int count)
		{
			byte[] h = Block(new byte[16]);
			byte[] counter = new byte[16];
			Array.Copy(cipher.Nonce, 0, counter, 0, 12);
			counter[15] = 1;
			byte[] j0 = (byte[])counter.Clone();
			byte[] output = new byte[count];
			for (int position = 0; position < count; position += 16)
			{
				for (int index = 15; index >= 12; index--) if (++counter[index] != 0) break;
				byte[] stream = Block(counter);
				for (int index = 0; index < 16 && position + index < count; index++) output[position + index] = (byte)(input[offset + position + index] ^ stream[index]);
			}
			byte[] cipherText = encrypt ? output : ByteUtil.K(input, offset, count);
			byte[] computed = GHash(h, cipher.Aad, cipherText);
			byte[] mask = Block(j0);
			for (int index = 0; index < 16; index++) computed[index] ^= mask[index];
			tag = ByteUtil.K(computed, 0, cipher.TagBits / 8);
			if (!encrypt && !ByteUtil.q(tag, cipher.ExpectedTag)) throw new CryptographicException("The authentication tag does not match.");
			return output;
		}

		public byte[] MB() { return tag; }

		private static byte[] GHash(byte[] h, byte[] aad, byte[] text)
		{
			byte[] y = new byte[16];
			Absorb(y, h, aad);
			Absorb(y, h, text);
			byte[] lengths = new byte[16];
			ByteUtil.w((long)aad.Length * 8, lengths, 0, 8);
			ByteUtil.w((long)text.Length * 8, lengths, 8, 8);
			for (int index = 0; index < 16; index++) y[index] ^= lengths[index];
			return Multiply(y, h);
		}

		private static void Absorb(byte[] y, byte[] h, byte[] data)
		{
			for (int position = 0; position < data.Length; position += 16)
			{
				for (int index = 0; index < 16 && position + index < data.Length; index++) y[index] ^= data[position + index];
				byte[] product = Multiply(y, h);
				Array.Copy(product, y, 16);
			}
		}

		private static byte[] Multiply(byte[] x, byte[] y)
		{
			byte[] z = new byte[16];
			byte[] v = (byte[])y.Clone();
			for (int bit = 0; bit < 128; bit++)
			{
				if (((x[bit >> 3] >> (7 - (bit & 7))) & 1) != 0) for (int index = 0; index < 16; index++) z[index] ^= v[index];
				bool low = (v[15] & 1) != 0;
				for (int index = 15; index > 0; index--) v[index] = (byte)((v[index] >> 1) | (v[index - 1] << 7));
				v[0] >>= 1;
				if (low) v[0] ^= 0xE1;
			}
			return z;
		}
	}

	/// <summary>
	/// The Poly1305 authenticator of the ChaCha20-Poly1305 packets, which this build does not offer
	/// (see SymmetricCipher.V).
	/// </summary>
	internal class MessageAuthenticator
	{
		public void j() { throw new CryptographicException("ChaCha20-Poly1305 is not available in this build."); }
		public void E(byte[] key, byte[] nonce, long counter) { j(); }
		public void b(byte[] data) { j(); }
	}

	/// <summary>
	/// The zlib compressor of SSH packets: each Process writes the input as one block of
	/// fixed-Huffman literals (RFC 1951) into the bit buffer and gives the bytes; WriteSyncFlush
	/// (the base) ends the packet on a byte boundary.
	/// </summary>
	internal sealed class DeflateCompressor : CompressionStream
	{
		public DeflateCompressor()
		{
			Bits = new CompressionBuffer();
			Reset();
		}

		private void Code(int code, int length)
		{
			int reversed = 0;
			for (int index = 0; index < length; index++) reversed |= ((code >> index) & 1) << (length - 1 - index);
			Bits.WriteBits(reversed, length);
		}

		public override int Process(byte[] buffer, int offset, int count)
		{
			if (State == 3)
			{
				Bits.WriteBits(0, 1);
				Bits.WriteBits(1, 2);
				for (int index = InputOffset; index < InputEnd; index++)
				{
					int value = InputBuffer[index];
					if (value < 144) Code(0x30 + value, 8);
					else Code(0x190 + value - 144, 9);
				}
				Code(0, 7);
				InputOffset = InputEnd;
				State = 0;
			}
			return ReadOutput(buffer, offset, count);
		}
	}

	/// <summary>
	/// The zlib decompressor of SSH packets (RFC 1951 stored, fixed and dynamic blocks): ReadOutput
	/// takes a packet's compressed bytes, c gives the decompressed ones, w the bytes still to give.
	/// The 32 KB window is kept across packets.
	/// </summary>
	internal sealed class InflateDecompressor
	{
		private static readonly int[] LengthBase = { 3, 4, 5, 6, 7, 8, 9, 10, 11, 13, 15, 17, 19, 23, 27, 31, 35, 43, 51, 59, 67, 83, 99, 115, 131, 163, 195, 227, 258 };
		private static readonly int[] LengthExtra = { 0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 1, 1, 2, 2, 2, 2, 3, 3, 3, 3, 4, 4, 4, 4, 5, 5, 5, 5, 0 };
		private static readonly int[] DistanceBase = { 1, 2, 3, 4, 5, 7, 9, 13, 17, 25, 33, 49, 65, 97, 129, 193, 257, 385, 513, 769, 1025, 1537, 2049, 3073, 4097, 6145, 8193, 12289, 16385, 24577 };
		private static readonly int[] DistanceExtra = { 0, 0, 0, 0, 1, 1, 2, 2, 3, 3, 4, 4, 5, 5, 6, 6, 7, 7, 8, 8, 9, 9, 10, 10, 11, 11, 12, 12, 13, 13 };
		private static readonly int[] CodeOrder = { 16, 17, 18, 0, 8, 7, 9, 6, 10, 5, 11, 4, 12, 3, 13, 2, 14, 1, 15 };

		private readonly System.Collections.Generic.List<byte> history = new System.Collections.Generic.List<byte>();
		private readonly System.IO.MemoryStream pending = new System.IO.MemoryStream();
		private int pendingRead;
		private byte[] input;
		private int position, end, bitBuffer, bitCount;

		public void ReadOutput(byte[] data, int offset, int count)
		{
			input = data; position = offset; end = offset + count; bitBuffer = 0; bitCount = 0;
			while (position < end)
			{
				bool last = Bits(1) == 1;
				int type = Bits(2);
				if (type == 0) Stored();
				else if (type == 1) Block(Fixed(true), Fixed(false));
				else if (type == 2) Dynamic();
				else throw new SshException(1016, "Invalid compressed block.");
				if (last) break;
			}
		}

		public int c(byte[] buffer, int offset, int count)
		{
			byte[] data = pending.GetBuffer();
			int available = (int)pending.Length - pendingRead;
			int copied = Math.Min(count, available);
			Array.Copy(data, pendingRead, buffer, offset, copied);
			pendingRead += copied;
			if (pendingRead == pending.Length) { pending.SetLength(0); pendingRead = 0; }
			return copied;
		}

		public int w() { return (int)pending.Length - pendingRead; }

		private int Bits(int count)
		{
			while (bitCount < count)
			{
				if (position >= end) throw new SshException(1016, "Compressed data ended early.");
				bitBuffer |= input[position++] << bitCount;
				bitCount += 8;
			}
			int value = bitBuffer & ((1 << count) - 1);
			bitBuffer >>= count;
			bitCount -= count;
			return value;
		}

		private void Emit(byte value)
		{
			pending.WriteByte(value);
			history.Add(value);
			if (history.Count > 65536) history.RemoveRange(0, history.Count - 32768);
		}

		private void Stored()
		{
			bitBuffer = 0; bitCount = 0;
			int length = input[position] | (input[position + 1] << 8);
			position += 4;
			for (int index = 0; index < length; index++) Emit(input[position++]);
		}

		// a Huffman table: counts per length and symbols in code order
		private sealed class Table { public int[] Counts = new int[16]; public int[] Symbols; }

		private static Table Build(int[] lengths, int count)
		{
			Table table = new Table();
			table.Symbols = new int[count];
			for (int symbol = 0; symbol < count; symbol++) table.Counts[lengths[symbol]]++;
			table.Counts[0] = 0;
			int[] offsets = new int[16];
			for (int length = 1; length < 16; length++) offsets[length] = offsets[length - 1] + table.Counts[length - 1];
			for (int symbol = 0; symbol < count; symbol++) if (lengths[symbol] != 0) table.Symbols[offsets[lengths[symbol]]++] = symbol;
			return table;
		}

		private int Decode(Table table)
		{
			int code = 0, first = 0, index = 0;
			for (int length = 1; length < 16; length++)
			{
				code |= Bits(1);
				int count = table.Counts[length];
				if (code - count < first) return table.Symbols[index + (code - first)];
				index += count; first += count; first <<= 1; code <<= 1;
			}
			throw new SshException(1016, "Invalid compressed code.");
		}

		private static Table Fixed(bool literals)
		{
			if (!literals) { int[] distances = new int[30]; for (int i = 0; i < 30; i++) distances[i] = 5; return Build(distances, 30); }
			int[] lengths = new int[288];
			for (int i = 0; i < 288; i++) lengths[i] = i < 144 ? 8 : i < 256 ? 9 : i < 280 ? 7 : 8;
			return Build(lengths, 288);
		}

		private void Dynamic()
		{
			int literalCount = Bits(5) + 257, distanceCount = Bits(5) + 1, codeCount = Bits(4) + 4;
			int[] codeLengths = new int[19];
			for (int index = 0; index < codeCount; index++) codeLengths[CodeOrder[index]] = Bits(3);
			Table codes = Build(codeLengths, 19);
			int[] lengths = new int[literalCount + distanceCount];
			for (int index = 0; index < lengths.Length;)
			{
				int symbol = Decode(codes);
				if (symbol < 16) { lengths[index++] = symbol; continue; }
				int repeat, value = 0;
				if (symbol == 16) { value = lengths[index - 1]; repeat = 3 + Bits(2); }
				else if (symbol == 17) repeat = 3 + Bits(3);
				else repeat = 11 + Bits(7);
				while (repeat-- > 0) lengths[index++] = value;
			}
			int[] literalLengths = new int[literalCount];
			int[] distanceLengths = new int[distanceCount];
			Array.Copy(lengths, literalLengths, literalCount);
			Array.Copy(lengths, literalCount, distanceLengths, 0, distanceCount);
			Block(Build(literalLengths, literalCount), Build(distanceLengths, distanceCount));
		}

		private void Block(Table literals, Table distances)
		{
			while (true)
			{
				int symbol = Decode(literals);
				if (symbol < 256) { Emit((byte)symbol); continue; }
				if (symbol == 256) return;
				symbol -= 257;
				int length = LengthBase[symbol] + Bits(LengthExtra[symbol]);
				int code = Decode(distances);
				int distance = DistanceBase[code] + Bits(DistanceExtra[code]);
				int start = history.Count - distance;
				for (int index = 0; index < length; index++) Emit(history[start + index]);
			}
		}
	}
}

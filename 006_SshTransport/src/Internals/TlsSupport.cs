using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;

namespace SshTransport
{
	/// <summary>
	/// An HMAC (of a cipher suite, CipherSuite.CreateHashEngine, or of a WinZip AES entry): SetKey sets
	/// its key, ComputeHash computes it at once, Initialize/TransformBlock/TransformFinalBlock over
	/// parts and Hash gives the result; HashSize is its size in bits.
	/// </summary>
	internal abstract class HashEngine
	{
		private readonly HMAC hmac;

		protected HashEngine(HMAC hmac) { this.hmac = hmac; }

		public void SetKey(byte[] key) { hmac.Key = key; }
		public byte[] ComputeHash(byte[] data) { return hmac.ComputeHash(data); }
		public int HashSize { get { return hmac.HashSize; } }
		public void Initialize() { hmac.Initialize(); }
		public int TransformBlock(byte[] input, int offset, int count, byte[] output, int outputOffset) { return hmac.TransformBlock(input, offset, count, output, outputOffset); }
		public byte[] TransformFinalBlock(byte[] input, int offset, int count) { return hmac.TransformFinalBlock(input, offset, count); }
		public byte[] Hash { get { return hmac.Hash; } }
	}

	internal sealed class Md5Engine : HashEngine { public Md5Engine() : base(new HMACMD5()) { } }
	internal sealed class Sha1Engine : HashEngine
	{
		public Sha1Engine() : base(new HMACSHA1()) { }
		public Sha1Engine(byte[] key) : base(new HMACSHA1(key)) { }
	}
	internal sealed class Sha256Engine : HashEngine { public Sha256Engine() : base(new HMACSHA256()) { } }
	internal sealed class Sha384Engine : HashEngine { public Sha384Engine() : base(new HMACSHA384()) { } }

	/// <summary>A growable byte buffer (ByteBuffer2) as the cipher suites use it: i appends bytes, m a byte, E gives them, A their count or a range.</summary>
	internal class ByteBuffer : ByteBuffer2
	{
		public ByteBuffer() { }
		public ByteBuffer(byte[] data) { pg(data); }

		public void i(byte[] data) { pg(data); }
		public void m(byte value) { pg(value); }
		public byte[] E() { return i(); }
		public int A() { return P(); }
		public byte[] A(int offset, int count) { return w(offset, count); }
		public byte[] c() { return i(); }
		public void l(byte[] data) { pg(data); }
		public void G(byte[] data, int offset, int count) { Qx(data, offset, count); }
		public void G(string text) { pg(System.Text.Encoding.UTF8.GetBytes(text ?? "")); }
		public void r(string text) { G(text); }
		public byte YO(int index) { return i()[index]; }
		/// <summary>Empties the buffer (O()) or sets its content (O(data)).</summary>
		public void O() { V(); }
		public void O(byte[] data) { V(); pg(data); }
		public string S() { return System.Text.Encoding.UTF8.GetString(i()); }
		public string X() { return S(); }
		/// <summary>Where value first stands in the content (-1: nowhere).</summary>
		public int z(byte[] value)
		{
			byte[] data = i();
			for (int at = 0; at <= data.Length - value.Length; at++)
			{
				int k = 0;
				while (k < value.Length && data[at + k] == value[k]) k++;
				if (k == value.Length) return at;
			}
			return -1;
		}
		/// <summary>Takes count bytes from offset out of the buffer (in place) and gives the buffer.</summary>
		public new ByteBuffer X(int offset, int count)
		{
			ByteBuffer2 rest = base.X(offset, count);
			V();
			pg(rest.i());
			return this;
		}
	}

	/// <summary>Assembles a TLS record from what its cipher gave: T the body, the rest and the AEAD tag; j the body and the rest.</summary>
	internal static class TlsRecordCrypto
	{
		public static byte[] T(byte[] body, byte[] rest, byte[] tag) { return Org.BouncyCastle.Utilities.Arrays.ConcatenateAll(body, rest, tag); }
		public static byte[] j(byte[] body, byte[] rest) { return Org.BouncyCastle.Utilities.Arrays.Concatenate(body, rest); }
	}

	/// <summary>TLS versions: O tells TLS 1.3 (0x0304) or one of its drafts (0x7fxx).</summary>
	internal static class SuiteValidator
	{
		public static bool O(short version) { return version == 0x0304 || (version & 0xff00) == 0x7f00; }
	}

	/// <summary>RC4 as the framework's cipher type (the package's RC4 engine): a stream cipher, so a block is one byte.</summary>
	internal sealed class StreamCipher : SymmetricAlgorithm
	{
		public StreamCipher()
		{
			LegalBlockSizesValue = new[] { new KeySizes(8, 8, 0) };
			LegalKeySizesValue = new[] { new KeySizes(40, 2048, 8) };
			BlockSizeValue = 8;
			KeySizeValue = 128;
		}

		public override ICryptoTransform CreateEncryptor(byte[] key, byte[] iv) { return new Transform(key); }
		public override ICryptoTransform CreateDecryptor(byte[] key, byte[] iv) { return new Transform(key); }
		public override void GenerateKey() { KeyValue = CryptoUtil.RandomBytes(KeySizeValue / 8); }
		public override void GenerateIV() { IVValue = new byte[0]; }

		private sealed class Transform : ICryptoTransform
		{
			private readonly RC4Engine engine = new RC4Engine();

			public Transform(byte[] key) { engine.Init(true, new KeyParameter(key)); }

			public int InputBlockSize { get { return 1; } }
			public int OutputBlockSize { get { return 1; } }
			public bool CanTransformMultipleBlocks { get { return true; } }
			public bool CanReuseTransform { get { return false; } }

			public int TransformBlock(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset)
			{
				engine.ProcessBytes(input, inputOffset, inputCount, output, outputOffset);
				return inputCount;
			}

			public byte[] TransformFinalBlock(byte[] input, int inputOffset, int inputCount)
			{
				byte[] output = new byte[inputCount];
				TransformBlock(input, inputOffset, inputCount, output, 0);
				return output;
			}

			public void Dispose() { }
		}
	}

	/// <summary>
	/// AES-GCM as the framework's cipher type (the package's GCM mode): U gives a record its nonce,
	/// additional data and tag (the tag to check, or its size in bits to make one); TransformBlock
	/// encrypts or decrypts the record body in place and hI gives the tag made.
	/// </summary>
	internal sealed class AeadCipher : SymmetricAlgorithm
	{
		public AeadCipher()
		{
			LegalBlockSizesValue = new[] { new KeySizes(128, 128, 0) };
			LegalKeySizesValue = new[] { new KeySizes(128, 256, 64) };
			BlockSizeValue = 128;
			KeySizeValue = 128;
		}

		public override ICryptoTransform CreateEncryptor(byte[] key, byte[] iv) { return new AeadEncryptor(key); }
		public override ICryptoTransform CreateDecryptor(byte[] key, byte[] iv) { return new AeadDecryptor(key); }
		public override void GenerateKey() { KeyValue = CryptoUtil.RandomBytes(KeySizeValue / 8); }
		public override void GenerateIV() { IVValue = CryptoUtil.RandomBytes(12); }

		internal abstract class AeadTransform : ICryptoTransform
		{
			protected readonly byte[] key;
			protected byte[] nonce;
			protected byte[] additionalData;

			protected AeadTransform(byte[] key) { this.key = key; }

			public int InputBlockSize { get { return 1; } }
			public int OutputBlockSize { get { return 1; } }
			public bool CanTransformMultipleBlocks { get { return true; } }
			public bool CanReuseTransform { get { return true; } }

			public abstract int TransformBlock(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);

			public byte[] TransformFinalBlock(byte[] input, int inputOffset, int inputCount) { return new byte[0]; }

			public void Dispose() { }
		}

		internal sealed class AeadEncryptor : AeadTransform
		{
			private int tagBits = 128;
			private byte[] tag = new byte[0];

			public AeadEncryptor(byte[] key) : base(key) { }

			public void U(byte[] nonce, byte[] additionalData, int tagBits)
			{
				this.nonce = nonce;
				this.additionalData = additionalData;
				this.tagBits = tagBits;
			}

			public byte[] hI() { return tag; }

			public override int TransformBlock(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset)
			{
				GcmBlockCipher gcm = new GcmBlockCipher(new AesEngine());
				gcm.Init(true, new AeadParameters(new KeyParameter(key), tagBits, nonce, additionalData));
				byte[] sealedBytes = new byte[gcm.GetOutputSize(inputCount)];
				int written = gcm.ProcessBytes(input, inputOffset, inputCount, sealedBytes, 0);
				gcm.DoFinal(sealedBytes, written);
				Array.Copy(sealedBytes, 0, output, outputOffset, inputCount);
				tag = gcm.GetMac();
				return inputCount;
			}
		}

		internal sealed class AeadDecryptor : AeadTransform
		{
			private byte[] tag;

			public AeadDecryptor(byte[] key) : base(key) { }

			public void U(byte[] nonce, byte[] additionalData, byte[] tag)
			{
				this.nonce = nonce;
				this.additionalData = additionalData;
				this.tag = tag;
			}

			public override int TransformBlock(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset)
			{
				GcmBlockCipher gcm = new GcmBlockCipher(new AesEngine());
				gcm.Init(false, new AeadParameters(new KeyParameter(key), tag.Length * 8, nonce, additionalData));
				byte[] sealedBytes = Org.BouncyCastle.Utilities.Arrays.Concatenate(Org.BouncyCastle.Utilities.Arrays.CopyOfRange(input, inputOffset, inputOffset + inputCount), tag);
				byte[] plain = new byte[gcm.GetOutputSize(sealedBytes.Length)];
				int written = gcm.ProcessBytes(sealedBytes, 0, sealedBytes.Length, plain, 0);
				try
				{
					gcm.DoFinal(plain, written);
				}
				catch (Org.BouncyCastle.Crypto.InvalidCipherTextException ex)
				{
					throw new CryptographicException("The TLS record failed its authentication check: " + ex.Message);
				}
				Array.Copy(plain, 0, output, outputOffset, inputCount);
				return inputCount;
			}
		}
	}
}

/*
 * Decrypts a downloaded document while it is being written. DecryptingStream passes each write to
 * its inner sink, which runs the bytes through a SymmetricCipher's Update and forwards the
 * plaintext to the target ByteStream through gI. ML then calls Final for the held-back block,
 * writes that result to the target and calls the target's ML. Framework algorithms decrypt through
 * a CryptoStream into a buffer that is emptied after each call, while the package engines use a
 * padded CBC cipher.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Parameters;

namespace ODataProvider
{
	/// <summary>
	/// The cipher a document download is decrypted with (SharePointClient.CreateCipher): Update
	/// decrypts the next bytes, Final the last block and its padding. AES, DES, TripleDES, RC2 and
	/// Rijndael are the framework's; Blowfish, CAST5, Skipjack, TEA and Twofish the package's
	/// (BouncyCastle.Cryptography).
	/// </summary>
	internal abstract class SymmetricCipher
	{
		/// <summary>
		/// The result may be shorter than count or empty, because a block cipher keeps partial
		/// blocks back until more data or Final arrives.
		/// </summary>
		public abstract byte[] Update(byte[] data, int offset, int count);
		public abstract byte[] Final();
	}

	/// <summary>A framework algorithm, decrypting through a CryptoStream into a memory buffer.</summary>
	internal abstract class FrameworkCipher : SymmetricCipher
	{
		/// <summary>
		/// Collects decrypted output between calls. Drain empties it, so each call returns only the
		/// bytes produced since the last one.
		/// </summary>
		private readonly MemoryStream output = new MemoryStream();
		private readonly CryptoStream crypto;

		protected FrameworkCipher(SymmetricAlgorithm algorithm, byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize)
		{
			// These settings are applied before CreateDecryptor because the decryptor takes them
			// at creation and later changes would not reach it.
			algorithm.BlockSize = blockSize;
			algorithm.Mode = mode;
			algorithm.Padding = padding;
			// In write mode the decryptor pushes plaintext into output as ciphertext is written.
			this.crypto = new CryptoStream(this.output, algorithm.CreateDecryptor(key, iv), CryptoStreamMode.Write);
		}

		public override byte[] Update(byte[] data, int offset, int count)
		{
			this.crypto.Write(data, offset, count);
			return Drain();
		}

		public override byte[] Final()
		{
			// Decrypts the block held back for padding and strips the padding, so this is where a
			// wrong key or bad padding shows up.
			this.crypto.FlushFinalBlock();
			return Drain();
		}

		private byte[] Drain()
		{
			byte[] bytes = this.output.ToArray();
			// Truncating to zero also moves Position back to 0, so the next write starts a fresh
			// buffer.
			this.output.SetLength(0);
			return bytes;
		}
	}

	/// <summary>A package block cipher in CBC mode with PKCS7 padding (the only mode and padding CreateCipher asks for).</summary>
	internal abstract class PackageCipher : SymmetricCipher
	{
		private readonly PaddedBufferedBlockCipher cipher;

		protected PackageCipher(IBlockCipher engine, byte[] key, byte[] iv)
		{
			// The engine is wrapped in CBC and then in PKCS7 padding, so the padding is removed
			// after chaining.
			this.cipher = new PaddedBufferedBlockCipher(new CbcBlockCipher(engine), new Pkcs7Padding());
			// Passing false to Init selects decryption. The iv length must equal the engine's
			// block size, or Init throws.
			this.cipher.Init(false, new ParametersWithIV(new KeyParameter(key), iv));
		}

		/// <summary>
		/// An empty result is turned into an empty array, so callers can always read Length.
		/// </summary>
		public override byte[] Update(byte[] data, int offset, int count) { return this.cipher.ProcessBytes(data, offset, count) ?? new byte[0]; }

		/// <summary>
		/// Returns the last plaintext with the padding removed, and throws if the padding does not
		/// check out.
		/// </summary>
		public override byte[] Final() { return this.cipher.DoFinal(); }
	}

	internal sealed class AesCipher : FrameworkCipher
	{
		public AesCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(Aes.Create(), key, iv, mode, padding, blockSize) { }
	}

	internal sealed class DesCipher : FrameworkCipher
	{
		public DesCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(DES.Create(), key, iv, mode, padding, blockSize) { }
	}

	internal sealed class TripleDesCipher : FrameworkCipher
	{
		public TripleDesCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(TripleDES.Create(), key, iv, mode, padding, blockSize) { }
	}

	internal sealed class RC2Cipher : FrameworkCipher
	{
		public RC2Cipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(RC2.Create(), key, iv, mode, padding, blockSize) { }
	}

	/// <summary>Rijndael with its default 128-bit block.</summary>
	internal sealed class RijndaelCipher : FrameworkCipher
	{
		public RijndaelCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding) : base(Rijndael.Create(), key, iv, mode, padding, 128) { }
	}

	internal sealed class BlowfishCipher : PackageCipher
	{
		public BlowfishCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(new BlowfishEngine(), key, iv) { }
	}

	internal sealed class CastCipher : PackageCipher
	{
		public CastCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(new Cast5Engine(), key, iv) { }
	}

	internal sealed class SkipjackCipher : PackageCipher
	{
		public SkipjackCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(new SkipjackEngine(), key, iv) { }
	}

	internal sealed class TeaCipher : PackageCipher
	{
		public TeaCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(new TeaEngine(), key, iv) { }
	}

	internal sealed class TwofishCipher : PackageCipher
	{
		public TwofishCipher(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int blockSize) : base(new TwofishEngine(), key, iv) { }
	}

	/// <summary>
	/// The stream a download is written to when it is encrypted: what is written is decrypted into
	/// the target stream; ML writes the last block (a padding or key error throws).
	/// </summary>
	internal sealed class DecryptingStream : ByteStream
	{
		private readonly ByteStream target;
		private readonly SymmetricCipher cipher;

		/// <summary>
		/// The sink is created before this object exists, so Owner is set afterwards. Without it,
		/// the first write would fail on a null Owner.
		/// </summary>
		public DecryptingStream(ByteStream target, SymmetricCipher cipher) : base(new DecryptingSink())
		{
			this.target = target;
			this.cipher = cipher;
			((DecryptingSink)this.stream).Owner = this;
		}

		/// <summary>
		/// The final bytes must reach the target before the target's own ML is called. Otherwise
		/// the tail of the document would be lost.
		/// </summary>
		public override void ML()
		{
			byte[] last = this.cipher.Final();
			this.target.gI(last, 0, last.Length);
			this.target.ML();
		}

		private sealed class DecryptingSink : Stream
		{
			internal DecryptingStream Owner;

			public override void Write(byte[] buffer, int offset, int count)
			{
				// Decrypts each write straight away. When the cipher is still holding bytes back,
				// an empty array is forwarded to the target.
				byte[] plain = Owner.cipher.Update(buffer, offset, count);
				Owner.target.gI(plain, 0, plain.Length);
			}

			public override bool CanRead { get { return false; } }
			public override bool CanSeek { get { return false; } }
			public override bool CanWrite { get { return true; } }
			public override long Length { get { throw new NotSupportedException(); } }
			public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
			/// <summary>
			/// Nothing is buffered in the sink itself, because pending bytes stay in the cipher
			/// until Final, so Flush has nothing to do.
			/// </summary>
			public override void Flush() { }
			public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
			public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
			public override void SetLength(long value) { throw new NotSupportedException(); }
		}
	}
}

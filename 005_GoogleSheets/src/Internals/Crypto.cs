using System;
using System.IO;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Macs;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace GoogleSheets {
	/// <summary>Where bytes are written (EncryptingStream, the download target of the Drive client): WriteRange takes them, Close ends.</summary>
	internal abstract class ByteSink {
		public abstract void WriteRange(byte[] data, int offset, int length);
		public virtual void Write(byte[] data) { WriteRange(data, 0, data.Length); }
		public virtual void WriteByte(int value) { WriteRange(new byte[] { (byte)value }, 0, 1); }
		public virtual void Flush() { }
		public virtual void Close() { }
	}

	/// <summary>
	/// A stream of the crypto and transfer components, read (ro) or written (re, PS) under the
	/// names they call, closed with rZ; ro() gives its length when it is known (-1 when not).
	/// </summary>
	internal abstract class IStream : ByteSink {
		public virtual int ro(byte[] buffer) { throw new IOException("The stream cannot be read."); }
		public virtual long ro() { return -1L; }
		public void re(byte[] data) { Write(data); }
		public void PS(byte[] data, int offset, int length) { WriteRange(data, offset, length); }
		public void rZ() { Close(); }
		/// <summary>Reads into part of a buffer (PQ), skips so many bytes (rJ).</summary>
		public virtual int PQ(byte[] buffer, int offset, int count) {
			byte[] part = new byte[count];
			int read = ro(part);
			if (read > 0) Array.Copy(part, 0, buffer, offset, read);
			return read;
		}
		public virtual void rJ(long count) {
			byte[] skip = new byte[8192];
			while (count > 0) {
				int read = ro(count >= skip.Length ? skip : new byte[count]);
				if (read <= 0) break;
				count -= read;
			}
		}
		public void Gc() { Flush(); }
		public override void WriteRange(byte[] data, int offset, int length) { throw new IOException("The stream cannot be written."); }
	}

	/// <summary>A file read as a stream.</summary>
	internal sealed class FileReadStream : IStream {
		private readonly FileStream file;
		public FileReadStream(string path) { file = new FileStream(path, FileMode.Open, FileAccess.Read); }
		public override int ro(byte[] buffer) { return file.Read(buffer, 0, buffer.Length); }
		public override long ro() { return file.Length; }
		public override void rJ(long count) { file.Seek(count, SeekOrigin.Current); }
		public override void Close() { file.Close(); }
	}

	/// <summary>Bytes read as a stream.</summary>
	internal sealed class MemoryInputSource : IStream {
		private readonly MemoryStream data;
		public MemoryInputSource(byte[] bytes) { data = new MemoryStream(bytes ?? new byte[0], false); }
		public override int ro(byte[] buffer) { return data.Read(buffer, 0, buffer.Length); }
		public override long ro() { return data.Length; }
	}

	/// <summary>A file written as a stream (created anew).</summary>
	internal sealed class FileOutputSink : IStream {
		private readonly FileStream file;
		public FileOutputSink(string path) { file = new FileStream(path, FileMode.Create, FileAccess.Write); }
		public override void WriteRange(byte[] data, int offset, int length) { file.Write(data, offset, length); }
		public override void Flush() { file.Flush(); }
		public override void Close() { file.Close(); }
	}

	/// <summary>Bytes collected in memory; q gives them.</summary>
	internal sealed class MemoryOutputSink : IStream {
		private readonly MemoryStream data = new MemoryStream();
		public override void WriteRange(byte[] bytes, int offset, int length) { data.Write(bytes, offset, length); }
		public byte[] q() { return data.ToArray(); }
	}

	/// <summary>Told of a crypto run: b a message with its code, q the bytes done and the percent (-1 when the total is not known).</summary>
	internal interface IProgressListener {
		void b(int code, string message);
		void q(long bytes, int percent);
	}

	/// <summary>A byte list: appended to (W, n, F), cut at the front (g(count)), emptied (g()), read whole (W()) or from a place (y).</summary>
	internal sealed class ByteBuffer {
		private readonly MemoryStream data = new MemoryStream();
		/// <summary>Replaces the bytes (R); E gives them (as W()).</summary>
		public void R(byte[] bytes) { g(); if (bytes != null) data.Write(bytes, 0, bytes.Length); }
		public byte[] E() { return data.ToArray(); }
		public void g() { data.SetLength(0); }
		public void g(int count) {
			byte[] rest = y(Math.Min(count, (int)data.Length));
			g();
			data.Write(rest, 0, rest.Length);
		}
		public int d() { return (int)data.Length; }
		public byte[] W() { return data.ToArray(); }
		public void W(byte[] bytes, int length) { data.Write(bytes, 0, length); }
		public void n(byte[] bytes, int length) { data.Write(bytes, 0, length); }
		public void F(byte[] bytes) { data.Write(bytes, 0, bytes.Length); }
		/// <summary>The bytes from a place to the end.</summary>
		public byte[] y(int index) {
			byte[] all = data.ToArray();
			byte[] tail = new byte[all.Length - index];
			Array.Copy(all, index, tail, 0, tail.Length);
			return tail;
		}
	}

	/// <summary>Byte and hex helpers of the crypto component.</summary>
	internal static class BufferUtil {
		/// <summary>Hex text decoded into the holder's bytes.</summary>
		public static void u(string hex, StringHolder holder) { holder.u(Concat(holder.I(), TextCodec.Undo(8, System.Text.Encoding.ASCII.GetBytes(hex ?? "")))); }
		/// <summary>The first count bytes as hex text added to the holder.</summary>
		public static void d(byte[] bytes, int count, StringHolder holder) {
			byte[] part = new byte[count];
			Array.Copy(bytes, part, count);
			holder.j(TextCodec.Ro(TextCodec.g(8, part)));
		}
		/// <summary>Whether the text is hex (pairs of hex digits).</summary>
		public static bool d(string text) {
			if (text == null || text.Length % 2 != 0) return false;
			foreach (char c in text) if (!C(c)) return false;
			return true;
		}
		/// <summary>Hex text given as bytes decoded into the holder (replacing what it held).</summary>
		public static void R(byte[] bytes, int offset, int count, StringHolder holder) {
			byte[] hex = new byte[count];
			Array.Copy(bytes, offset, hex, 0, count);
			holder.u(TextCodec.Undo(8, hex));
		}
		public static bool C(char c) { return (c >= '0' && c <= '9') || (c >= 'a' && c <= 'f') || (c >= 'A' && c <= 'F'); }
		public static bool O(string path) { return File.Exists(path); }
		public static long n(string path) { return new FileInfo(path).Length; }
		/// <summary>Fills the holder with so many random bytes (a fresh IV).</summary>
		public static void B(StringHolder holder, int size) {
			byte[] random = new byte[size];
			using (RandomNumberGenerator generator = RandomNumberGenerator.Create()) generator.GetBytes(random);
			holder.u(random);
		}
		private static byte[] Concat(byte[] a, byte[] b) {
			byte[] all = new byte[a.Length + b.Length];
			Array.Copy(a, all, a.Length);
			Array.Copy(b, 0, all, a.Length, b.Length);
			return all;
		}
	}

	/// <summary>An error of the crypto code (the same error as ComponentException).</summary>
	internal sealed class CryptoException : ComponentException {
		public CryptoException(int code, string message) : base(code, message) { }
	}

	/// <summary>
	/// The protocol components' shared settings: S, the FIPS-compliant mode (UseFIPSCompliantAPI),
	/// which the crypto component reads; Y and EmptyBytes, an empty byte array; ApplySetting takes a
	/// setting the component itself does not know; ReportMessage passes on a message.
	/// </summary>
	internal partial class ApiClientBase {
		public static bool S;
		public static readonly byte[] Y = new byte[0];

		/// <summary>The component's encodings, and the lock its work is done under.</summary>
		protected internal readonly CharsetCodec U = new CharsetCodec();
		protected internal readonly object dny = new object();

		public ApiClientBase() { }
		public ApiClientBase(object owner) { }

		/// <summary>The length of a text (0 for none).</summary>
		protected internal int A(string text) { return text == null ? 0 : text.Length; }

		protected internal virtual string ApplySetting(RequestArguments args) {
			if (args.p("UseFIPSCompliantAPI")) {
				if (args.O()) return Convert.ToString(S);
				S = args.L();
				return "";
			}
			throw new ComponentException(202, "Unknown configuration setting: " + args.GetName() + ".");
		}

		public virtual void ReportMessage(int code, string message) { }
	}

	/// <summary>
	/// The algorithms of the crypto component by name (the framework's AES, DES, Triple DES, RC2 and
	/// Rijndael; IDEA, RC4, ChaCha20, Blowfish, Twofish, CAST5, TEA, XTEA and XXTEA on
	/// BouncyCastle.Cryptography; AES-GCM), and their settings and sizes.
	/// </summary>
	internal static class AlgorithmHelper {
		public static SymmetricAlgorithm O(string name) {
			switch (name.ToLowerInvariant()) {
				case "aes": return Aes.Create();
				case "des": return DES.Create();
				case "3des": return TripleDES.Create();
				case "rc2": return RC2.Create();
				case "rijndael": return Rijndael.Create();
				case "idea": return new BcSymmetricAlgorithm(() => new IdeaEngine(), 64, 128, 128, 128);
				case "blowfish": return new BcSymmetricAlgorithm(() => new BlowfishEngine(), 64, 32, 448, 448);
				case "twofish": return new BcSymmetricAlgorithm(() => new TwofishEngine(), 128, 64, 256, 256);
				case "cast5": return new BcSymmetricAlgorithm(() => new Cast5Engine(), 64, 40, 128, 128);
				case "rc4": return new BcStreamAlgorithm(false);
				case "chacha20": return new BcStreamAlgorithm(true);
				case "tea": return new TeaAlgorithm(2);
				case "xtea": return new TeaAlgorithm(1);
				case "xxtea": return new TeaAlgorithm(0);
				case "aes-gcm": return IAeadCipher.h(0);
				default: throw new CryptographicException("Unsupported algorithm " + name + ".");
			}
		}
		/// <summary>The algorithm's default key size in bits.</summary>
		public static int d(SymmetricAlgorithm algorithm) { return algorithm.KeySize; }
		public static int L(SymmetricAlgorithm algorithm) { return algorithm.BlockSize; }
		public static void y(SymmetricAlgorithm algorithm, byte[] key) {
			if (algorithm.ValidKeySize(key.Length * 8)) algorithm.KeySize = key.Length * 8;
			algorithm.Key = key;
		}
		public static void R(SymmetricAlgorithm algorithm, PaddingMode padding) { algorithm.Padding = padding; }
		public static void F(SymmetricAlgorithm algorithm, CipherMode mode) { algorithm.Mode = mode; }
		public static int p(ICryptoTransform transform) { return Math.Max(1, transform.InputBlockSize); }
		public static int E(ICryptoTransform transform) { return Math.Max(1, transform.OutputBlockSize); }
	}

	/// <summary>TEA's number of rounds.</summary>
	internal interface IRoundsConfigurable {
		void d(int rounds);
	}

	/// <summary>XTEA's number of rounds (u) and the byte order its words are read in (O: 0 big-endian, else little-endian).</summary>
	internal interface IXteaConfigurable {
		void u(int rounds);
		void O(int variant);
	}

	/// <summary>The block counter a ChaCha20 stream starts at.</summary>
	internal interface ICounterSetter {
		void Sc(long counter);
	}

	/// <summary>The block counter a ChaCha20-Poly1305 cipher starts at (the standard's 1; 0 means that too).</summary>
	internal interface IChaChaAeadSetter {
		void F(long counter);
	}

	/// <summary>The authentication tag of an AEAD transform: QZ gives the expected one before decrypting ends, QJ the one computed by encrypting.</summary>
	internal interface IAuthTagProvider {
		void QZ(byte[] tag);
		byte[] QJ();
	}

	/// <summary>A block cipher of BouncyCastle.Cryptography as a framework algorithm: its block and key sizes, the mode and padding it is set to.</summary>
	internal class BcSymmetricAlgorithm : SymmetricAlgorithm {
		private readonly Func<IBlockCipher> engine;

		public BcSymmetricAlgorithm(Func<IBlockCipher> engine, int blockBits, int minKeyBits, int maxKeyBits, int keyBits) {
			this.engine = engine;
			BlockSizeValue = blockBits;
			FeedbackSizeValue = blockBits;
			LegalBlockSizesValue = new KeySizes[] { new KeySizes(blockBits, blockBits, 0) };
			LegalKeySizesValue = new KeySizes[] { new KeySizes(minKeyBits, maxKeyBits, 8) };
			KeySizeValue = keyBits;
			ModeValue = CipherMode.CBC;
			PaddingValue = PaddingMode.PKCS7;
		}

		protected virtual IBlockCipher CreateEngine() { return engine(); }

		public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV) { return Create(true, rgbKey, rgbIV); }
		public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV) { return Create(false, rgbKey, rgbIV); }
		public override void GenerateKey() { KeyValue = Random(KeySizeValue / 8); }
		public override void GenerateIV() { IVValue = Random(BlockSizeValue / 8); }

		private ICryptoTransform Create(bool encrypting, byte[] key, byte[] iv) {
			IBlockCipher cipher = CreateEngine();
			IBlockCipherMode mode;
			switch (Mode) {
				case CipherMode.ECB: mode = new EcbBlockCipher(cipher); break;
				case CipherMode.CFB: mode = new CfbBlockCipher(cipher, FeedbackSize); break;
				case CipherMode.OFB: mode = new OfbBlockCipher(cipher, FeedbackSize); break;
				default: mode = new CbcBlockCipher(cipher); break;
			}
			IBufferedCipher buffered;
			if (Mode == CipherMode.CTS) buffered = new CtsBlockCipher(new CbcBlockCipher(cipher));
			else if (Mode == CipherMode.CFB || Mode == CipherMode.OFB || Padding == PaddingMode.None) buffered = new BufferedBlockCipher(mode);
			else buffered = new PaddedBufferedBlockCipher(mode, PaddingOf(Padding));
			ICipherParameters parameters = new KeyParameter(key);
			if (Mode != CipherMode.ECB) parameters = new ParametersWithIV(parameters, iv ?? new byte[cipher.GetBlockSize()]);
			buffered.Init(encrypting, parameters);
			int block = cipher.GetBlockSize();
			return new BcTransform(buffered, block);
		}

		private static IBlockCipherPadding PaddingOf(PaddingMode padding) {
			switch (padding) {
				case PaddingMode.Zeros: return new ZeroBytePadding();
				case PaddingMode.ANSIX923: return new X923Padding();
				case PaddingMode.ISO10126: return new ISO10126d2Padding();
				default: return new Pkcs7Padding();
			}
		}

		internal static byte[] Random(int size) {
			byte[] bytes = new byte[size];
			using (RandomNumberGenerator generator = RandomNumberGenerator.Create()) generator.GetBytes(bytes);
			return bytes;
		}
	}

	/// <summary>A stream cipher (RC4, or ChaCha20 with its 12-byte nonce and starting counter) as a framework algorithm.</summary>
	internal sealed class BcStreamAlgorithm : SymmetricAlgorithm, ICounterSetter {
		private readonly bool chacha;
		private long counter;

		public BcStreamAlgorithm(bool chacha) {
			this.chacha = chacha;
			BlockSizeValue = chacha ? 96 : 8;
			FeedbackSizeValue = BlockSizeValue;
			LegalBlockSizesValue = new KeySizes[] { new KeySizes(BlockSizeValue, BlockSizeValue, 0) };
			LegalKeySizesValue = chacha ? new KeySizes[] { new KeySizes(256, 256, 0) } : new KeySizes[] { new KeySizes(40, 2048, 8) };
			KeySizeValue = chacha ? 256 : 2048;
			ModeValue = CipherMode.ECB;
			PaddingValue = PaddingMode.None;
		}

		public void Sc(long value) { counter = value; }

		public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV) { return Create(rgbKey, rgbIV); }
		public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV) { return Create(rgbKey, rgbIV); }
		public override void GenerateKey() { KeyValue = BcSymmetricAlgorithm.Random(KeySizeValue / 8); }
		public override void GenerateIV() { IVValue = BcSymmetricAlgorithm.Random(12); }

		private ICryptoTransform Create(byte[] key, byte[] iv) {
			IStreamCipher cipher;
			if (chacha) {
				cipher = new ChaCha7539Engine();
				cipher.Init(true, new ParametersWithIV(new KeyParameter(key), iv));
				// The stream starts at the given block: the blocks before it are run off.
				if (counter > 0) {
					byte[] skip = new byte[64 * counter];
					cipher.ProcessBytes(skip, 0, skip.Length, skip, 0);
				}
			} else {
				cipher = new RC4Engine();
				cipher.Init(true, new KeyParameter(key));
			}
			return new BcTransform(new BufferedStreamCipher(cipher), 1, true);
		}
	}

	/// <summary>A transform on a BouncyCastle buffered cipher (set up by its algorithm).</summary>
	internal sealed class BcTransform : ICryptoTransform {
		private readonly IBufferedCipher cipher;
		private readonly int block;
		private readonly bool stream;

		public BcTransform(IBufferedCipher cipher, int block) : this(cipher, block, false) { }
		public BcTransform(IBufferedCipher cipher, int block, bool stream) { this.cipher = cipher; this.block = block; this.stream = stream; }

		public int InputBlockSize { get { return block; } }
		public int OutputBlockSize { get { return block; } }
		public bool CanTransformMultipleBlocks { get { return true; } }
		public bool CanReuseTransform { get { return false; } }

		public int TransformBlock(byte[] input, int offset, int count, byte[] output, int outputOffset) {
			return cipher.ProcessBytes(input, offset, count, output, outputOffset);
		}

		public byte[] TransformFinalBlock(byte[] input, int offset, int count) {
			byte[] output = new byte[cipher.GetOutputSize(count)];
			try {
				int length = cipher.ProcessBytes(input, offset, count, output, 0);
				if (!stream) length += cipher.DoFinal(output, length);
				if (length == output.Length) return output;
				byte[] exact = new byte[length];
				Array.Copy(output, exact, length);
				return exact;
			} catch (InvalidCipherTextException e) {
				throw new CryptographicException(e.Message, e);
			} catch (DataLengthException e) {
				throw new CryptographicException(e.Message, e);
			}
		}

		public void Dispose() { }
	}

	/// <summary>
	/// The TEA family as a framework algorithm: TEA (64-bit blocks, the given number of rounds),
	/// XTEA (likewise, words read big- or little-endian) and XXTEA (blocks of the block size, up to
	/// 2048 bits), with 128-bit keys.
	/// </summary>
	internal sealed class TeaAlgorithm : BcSymmetricAlgorithm, IRoundsConfigurable, IXteaConfigurable {
		private readonly int variant;
		private int rounds = 64;
		private int byteOrder;

		public TeaAlgorithm(int variant) : base(null, 64, 128, 128, 128) {
			this.variant = variant;
			if (variant == 0) LegalBlockSizesValue = new KeySizes[] { new KeySizes(64, 2048, 32) };
		}

		public void d(int value) { rounds = value; }
		public void u(int value) { rounds = value; }
		public void O(int value) { byteOrder = value; }

		protected override IBlockCipher CreateEngine() { return new TeaEngineFamily(variant, rounds, BlockSize / 8, byteOrder != 0); }
	}

	/// <summary>TEA, XTEA and XXTEA encryption of one block (the Feistel network of each, on 32-bit words).</summary>
	internal sealed class TeaEngineFamily : IBlockCipher {
		private const uint Delta = 0x9E3779B9;
		private readonly int variant;
		private readonly int rounds;
		private readonly int blockBytes;
		private readonly bool littleEndian;
		private uint[] key;
		private bool encrypting;

		public TeaEngineFamily(int variant, int rounds, int blockBytes, bool littleEndian) {
			this.variant = variant;
			this.rounds = rounds <= 0 ? 64 : rounds;
			this.blockBytes = variant == 0 ? blockBytes : 8;
			this.littleEndian = littleEndian;
		}

		public string AlgorithmName { get { return variant == 0 ? "XXTEA" : variant == 1 ? "XTEA" : "TEA"; } }
		public int GetBlockSize() { return blockBytes; }

		public void Init(bool forEncryption, ICipherParameters parameters) {
			byte[] k = ((KeyParameter)parameters).GetKey();
			if (k.Length != 16) throw new ArgumentException("The key must be 128 bits.");
			key = new uint[4];
			for (int i = 0; i < 4; i++) key[i] = Word(k, i * 4);
			encrypting = forEncryption;
		}

		public int ProcessBlock(byte[] input, int inOff, byte[] output, int outOff) {
			uint[] v = new uint[blockBytes / 4];
			for (int i = 0; i < v.Length; i++) v[i] = Word(input, inOff + i * 4);
			if (variant == 0) XxTea(v); else if (variant == 1) XTea(v); else Tea(v);
			for (int i = 0; i < v.Length; i++) Put(v[i], output, outOff + i * 4);
			return blockBytes;
		}

		private void Tea(uint[] v) {
			int cycles = Math.Max(1, rounds / 2);
			uint y = v[0], z = v[1], sum = encrypting ? 0 : unchecked(Delta * (uint)cycles);
			for (int i = 0; i < cycles; i++) {
				unchecked {
					if (encrypting) {
						sum += Delta;
						y += ((z << 4) + key[0]) ^ (z + sum) ^ ((z >> 5) + key[1]);
						z += ((y << 4) + key[2]) ^ (y + sum) ^ ((y >> 5) + key[3]);
					} else {
						z -= ((y << 4) + key[2]) ^ (y + sum) ^ ((y >> 5) + key[3]);
						y -= ((z << 4) + key[0]) ^ (z + sum) ^ ((z >> 5) + key[1]);
						sum -= Delta;
					}
				}
			}
			v[0] = y; v[1] = z;
		}

		private void XTea(uint[] v) {
			int cycles = Math.Max(1, rounds / 2);
			uint y = v[0], z = v[1], sum = encrypting ? 0 : unchecked(Delta * (uint)cycles);
			for (int i = 0; i < cycles; i++) {
				unchecked {
					if (encrypting) {
						y += (((z << 4) ^ (z >> 5)) + z) ^ (sum + key[sum & 3]);
						sum += Delta;
						z += (((y << 4) ^ (y >> 5)) + y) ^ (sum + key[(sum >> 11) & 3]);
					} else {
						z -= (((y << 4) ^ (y >> 5)) + y) ^ (sum + key[(sum >> 11) & 3]);
						sum -= Delta;
						y -= (((z << 4) ^ (z >> 5)) + z) ^ (sum + key[sum & 3]);
					}
				}
			}
			v[0] = y; v[1] = z;
		}

		private void XxTea(uint[] v) {
			int n = v.Length;
			int cycles = 6 + 52 / n;
			unchecked {
				uint y, z, sum, e;
				if (encrypting) {
					sum = 0; z = v[n - 1];
					while (cycles-- > 0) {
						sum += Delta;
						e = (sum >> 2) & 3;
						for (int p = 0; p < n; p++) {
							y = v[(p + 1) % n];
							z = v[p] += (((z >> 5) ^ (y << 2)) + ((y >> 3) ^ (z << 4))) ^ ((sum ^ y) + (key[(p & 3) ^ e] ^ z));
						}
					}
				} else {
					sum = (uint)cycles * Delta; y = v[0];
					while (cycles-- > 0) {
						e = (sum >> 2) & 3;
						for (int p = n - 1; p >= 0; p--) {
							z = v[(p + n - 1) % n];
							y = v[p] -= (((z >> 5) ^ (y << 2)) + ((y >> 3) ^ (z << 4))) ^ ((sum ^ y) + (key[(p & 3) ^ e] ^ z));
						}
						sum -= Delta;
					}
				}
			}
		}

		private uint Word(byte[] b, int at) {
			return littleEndian
				? (uint)(b[at] | b[at + 1] << 8 | b[at + 2] << 16 | b[at + 3] << 24)
				: (uint)(b[at] << 24 | b[at + 1] << 16 | b[at + 2] << 8 | b[at + 3]);
		}

		private void Put(uint w, byte[] b, int at) {
			if (littleEndian) { b[at] = (byte)w; b[at + 1] = (byte)(w >> 8); b[at + 2] = (byte)(w >> 16); b[at + 3] = (byte)(w >> 24); }
			else { b[at] = (byte)(w >> 24); b[at + 1] = (byte)(w >> 16); b[at + 2] = (byte)(w >> 8); b[at + 3] = (byte)w; }
		}
	}

	/// <summary>
	/// An AEAD algorithm (h: 0 AES-GCM, 1 ChaCha20-Poly1305): g takes the nonce (false when its size
	/// does not fit), u the additional data, O the expected tag, E the tag length in bits; its
	/// transforms give the computed tag (IAuthTagProvider).
	/// </summary>
	internal abstract class IAeadCipher : SymmetricAlgorithm {
		private byte[] nonce;
		private byte[] aad = new byte[0];
		private byte[] expectedTag;
		private int tagBits = 128;

		public static IAeadCipher h(int kind) {
			if (kind == 0) return new GcmAlgorithm();
			if (kind == 1) return new ChaChaPolyAlgorithm();
			throw new CryptographicException("Unsupported AEAD algorithm.");
		}

		protected abstract bool ValidNonce(int length);
		protected abstract Org.BouncyCastle.Crypto.Modes.IAeadCipher CreateCipher();

		public bool g(byte[] iv) {
			if (iv == null || !ValidNonce(iv.Length)) return false;
			nonce = iv;
			return true;
		}
		public void u(byte[] additionalData) { aad = additionalData ?? new byte[0]; }
		public void O(byte[] tag) { expectedTag = tag; }
		public void E(int bits) {
			if (bits < 32 || bits > 128 || bits % 8 != 0) throw new CryptographicException("Invalid tag length.");
			tagBits = bits;
		}

		public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV) { return Create(true, rgbKey); }
		public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV) { return Create(false, rgbKey); }
		public override void GenerateKey() { KeyValue = BcSymmetricAlgorithm.Random(KeySizeValue / 8); }
		public override void GenerateIV() { IVValue = BcSymmetricAlgorithm.Random(12); }

		private ICryptoTransform Create(bool encrypting, byte[] key) {
			Org.BouncyCastle.Crypto.Modes.IAeadCipher cipher = CreateCipher();
			cipher.Init(encrypting, new AeadParameters(new KeyParameter(key), tagBits, nonce ?? new byte[12], aad));
			AeadTransform transform = new AeadTransform(cipher, encrypting, BlockSizeValue / 8);
			if (expectedTag != null) transform.QZ(expectedTag);
			return transform;
		}
	}

	/// <summary>AES in Galois/counter mode.</summary>
	internal sealed class GcmAlgorithm : IAeadCipher {
		public GcmAlgorithm() {
			BlockSizeValue = 128;
			LegalBlockSizesValue = new KeySizes[] { new KeySizes(128, 128, 0) };
			LegalKeySizesValue = new KeySizes[] { new KeySizes(128, 256, 64) };
			KeySizeValue = 256;
		}
		protected override bool ValidNonce(int length) { return length >= 1; }
		protected override Org.BouncyCastle.Crypto.Modes.IAeadCipher CreateCipher() { return new GcmBlockCipher(new AesEngine()); }
	}

	/// <summary>ChaCha20 with the Poly1305 authenticator (RFC 8439).</summary>
	internal sealed class ChaChaPolyAlgorithm : IAeadCipher, IChaChaAeadSetter {
		public ChaChaPolyAlgorithm() {
			BlockSizeValue = 96;
			LegalBlockSizesValue = new KeySizes[] { new KeySizes(96, 96, 0) };
			LegalKeySizesValue = new KeySizes[] { new KeySizes(256, 256, 0) };
			KeySizeValue = 256;
		}
		public void F(long counter) {
			if (counter > 1) throw new CryptographicException("ChaCha20-Poly1305 starts its counter at 1.");
		}
		protected override bool ValidNonce(int length) { return length == 12; }
		protected override Org.BouncyCastle.Crypto.Modes.IAeadCipher CreateCipher() { return new ChaCha20Poly1305(); }
	}

	/// <summary>An AEAD cipher as a transform: the text passes through; the tag is kept apart (QJ after encrypting) or given (QZ before decrypting ends).</summary>
	internal sealed class AeadTransform : ICryptoTransform, IAuthTagProvider {
		private readonly Org.BouncyCastle.Crypto.Modes.IAeadCipher cipher;
		private readonly bool encrypting;
		private readonly int block;
		private byte[] tag;

		public AeadTransform(Org.BouncyCastle.Crypto.Modes.IAeadCipher cipher, bool encrypting, int block) { this.cipher = cipher; this.encrypting = encrypting; this.block = block; }

		public int InputBlockSize { get { return Math.Max(1, block); } }
		public int OutputBlockSize { get { return Math.Max(1, block); } }
		public bool CanTransformMultipleBlocks { get { return true; } }
		public bool CanReuseTransform { get { return false; } }

		public void QZ(byte[] expected) { tag = expected; }
		public byte[] QJ() { return tag; }

		public int TransformBlock(byte[] input, int offset, int count, byte[] output, int outputOffset) {
			byte[] produced = new byte[cipher.GetUpdateOutputSize(count)];
			int length = cipher.ProcessBytes(input, offset, count, produced, 0);
			Array.Copy(produced, 0, output, outputOffset, length);
			return length;
		}

		public byte[] TransformFinalBlock(byte[] input, int offset, int count) {
			try {
				byte[] data = input;
				if (!encrypting && tag != null) {
					data = new byte[count + tag.Length];
					Array.Copy(input, offset, data, 0, count);
					Array.Copy(tag, 0, data, count, tag.Length);
					offset = 0;
					count = data.Length;
				}
				byte[] output = new byte[cipher.GetOutputSize(count)];
				int length = cipher.ProcessBytes(data, offset, count, output, 0);
				length += cipher.DoFinal(output, length);
				if (encrypting) {
					tag = cipher.GetMac();
					length -= tag.Length;
				}
				byte[] exact = new byte[length];
				Array.Copy(output, exact, length);
				return exact;
			} catch (InvalidCipherTextException e) {
				throw new CryptographicException(e.Message, e);
			}
		}

		public void Dispose() { }
	}

	/// <summary>AES as the managed fallback the FIPS mode uses for the feedback modes.</summary>
	internal sealed class ManagedFallbackCipher : BcSymmetricAlgorithm {
		public ManagedFallbackCipher() : base(() => new AesEngine(), 128, 128, 256, 256) {
			LegalKeySizesValue = new KeySizes[] { new KeySizes(128, 256, 64) };
		}
	}

	/// <summary>
	/// A key and IV derived from a password (KeyPassword): with an HMAC algorithm PBKDF2 on it, with
	/// a plain digest each piece the digest, iterated, of the piece before, the password and the salt.
	/// </summary>
	internal sealed class KeyDerivation {
		private byte[] salt = new byte[0];
		private string algorithm = "MD5";
		private string password = "";

		public void u(byte[] value) { salt = value ?? new byte[0]; }
		public void p(string name) { algorithm = name; }
		public void E(string value) { password = value ?? ""; }

		/// <summary>The same derivation (the Drive client's name; the flag is not used).</summary>
		public void u(int iterations, byte[] key, byte[] iv, bool flag) { h(iterations, key, iv); }

		public void h(int iterations, byte[] key, byte[] iv) {
			byte[] secret = System.Text.Encoding.UTF8.GetBytes(password);
			byte[] derived;
			if (algorithm.StartsWith("HMAC", StringComparison.OrdinalIgnoreCase)) {
				Pkcs5S2ParametersGenerator generator = new Pkcs5S2ParametersGenerator(Digest(algorithm.Substring(4)));
				generator.Init(secret, salt, Math.Max(1, iterations));
				derived = ((KeyParameter)generator.GenerateDerivedMacParameters((key.Length + iv.Length) * 8)).GetKey();
			} else {
				IDigest digest = Digest(algorithm);
				System.IO.MemoryStream all = new System.IO.MemoryStream();
				byte[] previous = new byte[0];
				while (all.Length < key.Length + iv.Length) {
					digest.BlockUpdate(previous, 0, previous.Length);
					digest.BlockUpdate(secret, 0, secret.Length);
					digest.BlockUpdate(salt, 0, salt.Length);
					previous = new byte[digest.GetDigestSize()];
					digest.DoFinal(previous, 0);
					for (int i = 1; i < iterations; i++) {
						digest.BlockUpdate(previous, 0, previous.Length);
						digest.DoFinal(previous, 0);
					}
					all.Write(previous, 0, previous.Length);
				}
				derived = all.ToArray();
			}
			Array.Copy(derived, 0, key, 0, key.Length);
			Array.Copy(derived, key.Length, iv, 0, iv.Length);
		}

		private static IDigest Digest(string name) {
			string n = name.ToUpperInvariant();
			if (n.StartsWith("SHA") && !n.StartsWith("SHA-")) n = "SHA-" + n.Substring(3);
			if (n == "SHA-1") n = "SHA-1";
			try {
				return DigestUtilities.GetDigest(n);
			} catch (SecurityUtilityException) {
				throw new ComponentException(101, "Invalid KeyPasswordAlgorithm.");
			}
		}
	}
}

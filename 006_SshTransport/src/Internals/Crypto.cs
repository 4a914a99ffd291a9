/*
 * Supplies the byte-level cryptography the provider uses: a SHA-256 digest, RSA encryption of a
 * buffer under a PEM public key, and AES transforms that run ECB, CBC, OFB and CFB (full-block and
 * 8-bit) by hand over the framework's raw AES block, plus a counter-mode pass over data in place.
 * RsaOaepCipher holds state: SetInput, SetPublicKey and Config must come before Encrypt, and
 * GetOutput then returns its result. The AES transforms keep a feedback register between calls, so
 * successive calls on one instance continue one stream. A separate static check compares a server
 * certificate's thumbprint with a configured certificate.
 */
using System;
using System.Security.Cryptography;

namespace SshTransport
{
	/// <summary>SHA-256 digest (the framework's SHA256).</summary>
	internal sealed class Sha256Hash
	{
		/// <summary>
		/// Creates and disposes a new SHA256 on each call, so no state is kept between calls.
		/// </summary>
		public byte[] ComputeHash(byte[] data)
		{
			using (SHA256 sha = SHA256.Create()) return sha.ComputeHash(data);
		}
	}

	/// <summary>
	/// RSA encryption with a server's public key (PEM "PUBLIC KEY" or "RSA PUBLIC KEY"), with OAEP
	/// padding (SHA-1) when UseOAEP=true, else PKCS#1 v1.5. Input, key and output are set and read
	/// as the caching_sha2_password exchange does.
	/// </summary>
	internal sealed class RsaOaepCipher
	{
		/// <summary>
		/// A private copy of the plaintext, so later changes to the caller's array do not reach
		/// Encrypt.
		/// </summary>
		private byte[] input;
		/// <summary>
		/// The PEM text as bytes, kept by reference and parsed only when Encrypt runs.
		/// </summary>
		private byte[] publicKey;
		private byte[] output;
		/// <summary>
		/// Passed as the fOAEP argument of RSACryptoServiceProvider.Encrypt; it stays false unless
		/// Config parses a true UseOAEP value.
		/// </summary>
		private bool useOaep;

		/// <summary>
		/// Throws if offset and count reach outside data; a count of 0 gives an empty input.
		/// </summary>
		public void SetInput(byte[] data, int offset, int count)
		{
			input = new byte[count];
			Array.Copy(data, offset, input, 0, count);
		}

		public void SetPublicKey(byte[] key) { publicKey = key; }
		/// <summary>
		/// The format argument is ignored; ReadPublicKey tells PKCS#1 from SubjectPublicKeyInfo by
		/// the PEM header text.
		/// </summary>
		public void SetKeyFormat(int format) { }

		/// <summary>
		/// Options that do not start with UseOAEP= (in any case) have no effect. The 8 in Substring
		/// is the length of that prefix, so "UseOAEP=true" hands "true" to ParseBool, with false as
		/// the fallback.
		/// </summary>
		public void Config(string option)
		{
			if (option.StartsWith("UseOAEP=", StringComparison.OrdinalIgnoreCase))
			{
				useOaep = SecurityHelpers.ParseBool(option.Substring(8), false);
			}
		}

		/// <summary>
		/// Parses the key and uses a new provider on every call, so the output depends only on the
		/// current input, key and padding flag.
		/// </summary>
		public void Encrypt()
		{
			using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider())
			{
				rsa.ImportParameters(ReadPublicKey(publicKey));
				output = rsa.Encrypt(input, useOaep);
			}
		}

		public byte[] GetOutput() { return output; }

		private static RSAParameters ReadPublicKey(byte[] pem)
		{
			string text = System.Text.Encoding.ASCII.GetString(pem);
			bool pkcs1 = text.Contains("BEGIN RSA PUBLIC KEY");
			// IndexOf("-----BEGIN") + 10 skips that marker, the next "-----" is the closing dashes
			// of the BEGIN line, and + 5 steps past them, so start lands on the first character of
			// the base64 body.
			int start = text.IndexOf("-----", text.IndexOf("-----BEGIN", StringComparison.Ordinal) + 10, StringComparison.Ordinal) + 5;
			int end = text.IndexOf("-----END", StringComparison.Ordinal);
			// Carriage returns and line feeds are removed, and NULs or spaces are trimmed from
			// both ends, before the body is decoded from base64.
			byte[] der = Convert.FromBase64String(text.Substring(start, end - start).Replace("\r", "").Replace("\n", "").Trim('\0', ' '));
			int pos = 0;
			if (!pkcs1)
			{
				// SubjectPublicKeyInfo: SEQUENCE { SEQUENCE { algorithm }, BIT STRING { RSAPublicKey } }
				ReadHeader(der, ref pos, 0x30);
				// The AlgorithmIdentifier is skipped whole by its length; which algorithm it names
				// is not checked.
				int algorithmLength = ReadHeader(der, ref pos, 0x30);
				pos += algorithmLength;
				ReadHeader(der, ref pos, 0x03);
				// Skips the BIT STRING's leading unused-bits byte, so pos rests on the inner
				// RSAPublicKey SEQUENCE.
				pos++;
			}
			// Both key forms meet here: an RSAPublicKey SEQUENCE holding the modulus, then the
			// public exponent, read in that order.
			ReadHeader(der, ref pos, 0x30);
			RSAParameters parameters = new RSAParameters();
			parameters.Modulus = ReadInteger(der, ref pos);
			parameters.Exponent = ReadInteger(der, ref pos);
			return parameters;
		}

		/// <summary>
		/// Checks the tag byte and returns the DER length, leaving pos on the first content byte.
		/// In short form the length is a single byte below 0x80. In long form the low seven bits
		/// count the big-endian length bytes that follow, e.g. 0x82 0x01 0x0A gives 266.
		/// </summary>
		private static int ReadHeader(byte[] der, ref int pos, int tag)
		{
			if (der[pos++] != tag) throw new CryptographicException("Invalid public key.");
			int length = der[pos++];
			if ((length & 0x80) != 0)
			{
				int bytes = length & 0x7F;
				length = 0;
				for (int i = 0; i < bytes; i++) length = (length << 8) | der[pos++];
			}
			return length;
		}

		private static byte[] ReadInteger(byte[] der, ref int pos)
		{
			int length = ReadHeader(der, ref pos, 0x02);
			int skip = 0;
			while (skip < length - 1 && der[pos + skip] == 0) skip++;
			byte[] value = new byte[length - skip];
			Array.Copy(der, pos + skip, value, 0, value.Length);
			// Advances by the full encoded length, skipped zeros included, so the next read starts
			// on the following element.
			pos += length;
			return value;
		}
	}

	/// <summary>
	/// AES transform of AesCipher: the block primitive is the framework's AES; the modes are run by
	/// CipherTransformBase.
	/// </summary>
	internal abstract class AesTransformBase : CipherTransformBase
	{
		/// <summary>
		/// ECB AES instances without padding, used as raw single-block primitives; every chaining
		/// mode below is built by hand on top of them.
		/// </summary>
		private readonly ICryptoTransform encryptBlock;
		private readonly ICryptoTransform decryptBlock;
		/// <summary>
		/// The chaining register. It starts as a copy of the IV (16 zero bytes when iv is null) and
		/// is updated block by block, so its state carries across calls, TransformFinalBlock
		/// included.
		/// </summary>
		private byte[] feedback;

		protected AesTransformBase(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int feedbackSize)
			: base(iv, 16, 16, mode, padding, feedbackSize)
		{
			Aes aes = Aes.Create();
			aes.Mode = CipherMode.ECB;
			aes.Padding = PaddingMode.None;
			aes.Key = key;
			encryptBlock = aes.CreateEncryptor();
			decryptBlock = aes.CreateDecryptor();
			feedback = iv != null ? (byte[])iv.Clone() : new byte[16];
		}

		protected abstract bool Encrypting { get; }

		protected void EncryptBlock(byte[] input, int inOffset, byte[] output, int outOffset)
		{
			encryptBlock.TransformBlock(input, inOffset, 16, output, outOffset);
		}

		/// <summary>
		/// Only whole 16-byte blocks are transformed; any remainder of inputCount is left unwritten
		/// in rgbOut.
		/// </summary>
		protected override void ProcessEcb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			ICryptoTransform block = Encrypting ? encryptBlock : decryptBlock;
			for (int i = 0; i + 16 <= inputCount; i += 16) block.TransformBlock(rgbIn, inputOffset + i, 16, rgbOut, outputOffset + i);
		}

		protected override void ProcessDirect(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			ProcessEcb(rgbIn, inputOffset, inputCount, rgbOut, outputOffset);
		}

		/// <summary>
		/// When encrypting, XORs each plaintext block with the previous ciphertext (the IV for the
		/// first block) before the block cipher, and keeps the output as the new feedback. When
		/// decrypting, copies the ciphertext aside first, so shared in and out buffers still work,
		/// then XORs the decrypted block with the old feedback.
		/// </summary>
		protected override void ProcessCbc(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			byte[] block = new byte[16];
			for (int i = 0; i + 16 <= inputCount; i += 16)
			{
				if (Encrypting)
				{
					for (int j = 0; j < 16; j++) block[j] = (byte)(rgbIn[inputOffset + i + j] ^ feedback[j]);
					encryptBlock.TransformBlock(block, 0, 16, rgbOut, outputOffset + i);
					Array.Copy(rgbOut, outputOffset + i, feedback, 0, 16);
				}
				else
				{
					byte[] cipher = new byte[16];
					Array.Copy(rgbIn, inputOffset + i, cipher, 0, 16);
					decryptBlock.TransformBlock(cipher, 0, 16, block, 0);
					for (int j = 0; j < 16; j++) rgbOut[outputOffset + i + j] = (byte)(block[j] ^ feedback[j]);
					feedback = cipher;
				}
			}
		}

		/// <summary>
		/// The keystream comes from encrypting the feedback again and again, whatever the data, so
		/// encryption and decryption are the same XOR; a short last block uses only as many
		/// keystream bytes as remain.
		/// </summary>
		protected override void ProcessOfb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			byte[] stream = new byte[16];
			for (int i = 0; i < inputCount; i += 16)
			{
				encryptBlock.TransformBlock(feedback, 0, 16, stream, 0);
				Array.Copy(stream, feedback, 16);
				for (int j = 0; j < 16 && i + j < inputCount; j++) rgbOut[outputOffset + i + j] = (byte)(rgbIn[inputOffset + i + j] ^ stream[j]);
			}
		}

		/// <summary>
		/// Costs one full block encryption per byte; the register shifts left by one byte and takes
		/// the keystream's first byte.
		/// </summary>
		protected override void ProcessOfb8(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			byte[] stream = new byte[16];
			for (int i = 0; i < inputCount; i++)
			{
				encryptBlock.TransformBlock(feedback, 0, 16, stream, 0);
				Array.Copy(feedback, 1, feedback, 0, 15);
				feedback[15] = stream[0];
				rgbOut[outputOffset + i] = (byte)(rgbIn[inputOffset + i] ^ stream[0]);
			}
		}

		/// <summary>
		/// The register holds the last ciphertext block. Encrypting writes back the output and
		/// decrypting writes back the input, which is the ciphertext in both cases. With a short
		/// last block, only its first n register bytes change.
		/// </summary>
		protected override void ProcessCfb(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			byte[] stream = new byte[16];
			for (int i = 0; i < inputCount; i += 16)
			{
				encryptBlock.TransformBlock(feedback, 0, 16, stream, 0);
				int n = Math.Min(16, inputCount - i);
				for (int j = 0; j < n; j++)
				{
					byte c = rgbIn[inputOffset + i + j];
					byte p = (byte)(c ^ stream[j]);
					rgbOut[outputOffset + i + j] = p;
					feedback[j] = Encrypting ? p : c;
				}
			}
		}

		/// <summary>
		/// Costs one block encryption per byte; the register shifts left and takes the ciphertext
		/// byte, which is the output when encrypting and the input when decrypting.
		/// </summary>
		protected override void ProcessCfb8(byte[] rgbIn, int inputOffset, int inputCount, byte[] rgbOut, int outputOffset)
		{
			byte[] stream = new byte[16];
			for (int i = 0; i < inputCount; i++)
			{
				encryptBlock.TransformBlock(feedback, 0, 16, stream, 0);
				byte c = rgbIn[inputOffset + i];
				byte o = (byte)(c ^ stream[0]);
				rgbOut[outputOffset + i] = o;
				Array.Copy(feedback, 1, feedback, 0, 15);
				feedback[15] = Encrypting ? o : c;
			}
		}

		/// <summary>
		/// Runs the last piece through the same mode as TransformBlock without adding or removing
		/// padding, so the output length equals inputCount; an empty input gives an empty array and
		/// leaves the feedback untouched.
		/// </summary>
		protected override byte[] ProcessFinalBlock(byte[] rgbIn, int inputOffset, int inputCount)
		{
			byte[] output = new byte[inputCount];
			if (inputCount > 0) TransformByMode(rgbIn, inputOffset, inputCount, output, 0);
			return output;
		}

		public override byte[] TransformFinalBlock(byte[] input, int offset, int count)
		{
			return ProcessFinalBlock(input, offset, count);
		}
	}

	internal sealed class AesEncryptor : AesTransformBase
	{
		public AesEncryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int feedbackSize) : base(key, iv, mode, padding, feedbackSize) { }
		protected override bool Encrypting { get { return true; } }

		/// <summary>The AES of a WinZip AES entry: f runs its counter mode (a little-endian counter from 1) over a block of data in place.</summary>
		public AesEncryptor(byte[] key) : this(key, new byte[16], CipherMode.ECB, PaddingMode.None, 128) { }

		/// <summary>
		/// The counter and keystream live on the instance, so successive calls to f continue the
		/// counter instead of restarting it.
		/// </summary>
		private readonly byte[] winZipCounter = new byte[16];
		private readonly byte[] winZipStream = new byte[16];

		public void f(byte[] data)
		{
			for (int i = 0; i < data.Length; i += 16)
			{
				// Byte 0 is incremented first, and the loop carries into byte k+1 only when byte k
				// wrapped to 0; e.g. FF 00 … becomes 00 01 ….
				for (int k = 0; k < 16 && ++winZipCounter[k] == 0; k++) { }
				EncryptBlock(winZipCounter, 0, winZipStream, 0);
				// A short last block is XORed with only as many keystream bytes as remain; the
				// same call both encrypts and decrypts.
				for (int k = 0; k < 16 && i + k < data.Length; k++) data[i + k] ^= winZipStream[k];
			}
		}
	}

	internal sealed class AesDecryptor : AesTransformBase
	{
		public AesDecryptor(byte[] key, byte[] iv, CipherMode mode, PaddingMode padding, int feedbackSize) : base(key, iv, mode, padding, feedbackSize) { }
		protected override bool Encrypting { get { return false; } }
	}
}

namespace SshTransport
{
	/// <summary>
	/// Checks a TLS server certificate against the SSLServerCert setting: "*" accepts any
	/// certificate; a certificate (PEM or DER, given as text or read from its file) accepts only
	/// that certificate; with no setting the framework's own check stands.
	/// </summary>
	internal static class CertificateValidator
	{
		/// <summary>
		/// With no configured value, the caller's accepted verdict is returned unchanged. The value
		/// "*" accepts any certificate. Otherwise both byte arrays are loaded as certificates and
		/// their SHA-1 thumbprints are compared, ignoring case. A null server certificate, or
		/// either array failing to load, gives false.
		/// </summary>
		public static bool q(byte[] trusted, string hostName, byte[] certEncoded, bool accepted)
		{
			if (trusted == null || trusted.Length == 0) return accepted;
			string text = System.Text.Encoding.ASCII.GetString(trusted).Trim();
			if (text == "*") return true;
			if (certEncoded == null) return false;
			try
			{
				System.Security.Cryptography.X509Certificates.X509Certificate2 expected = new System.Security.Cryptography.X509Certificates.X509Certificate2(trusted);
				System.Security.Cryptography.X509Certificates.X509Certificate2 actual = new System.Security.Cryptography.X509Certificates.X509Certificate2(certEncoded);
				return string.Equals(expected.Thumbprint, actual.Thumbprint, System.StringComparison.OrdinalIgnoreCase);
			}
			catch (System.Exception)
			{
				return false;
			}
		}
	}
}

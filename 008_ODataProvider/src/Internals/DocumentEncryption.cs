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
	/// The key derivation of the document client (a password to a key and an IV). No caller shows
	/// its derivation scheme, so this stand-in refuses: a document encrypted with a password can't
	/// be sent or read here (an explicit key and IV serve).
	/// </summary>
	internal sealed class KeyGenerator
	{
		private string password = "";

		/// <summary>The password.</summary>
		public void i(string value) { this.password = value ?? ""; }

		/// <summary>Fills the key and the IV from the password; refused (the scheme is unknown).</summary>
		public void N(int scheme, byte[] key, byte[] iv, bool flag)
		{
			throw new NotSupportedException("Deriving a key and IV from a password is not supported by this build.");
		}
	}

	/// <summary>
	/// Encrypts or decrypts a whole file or stream into a file for the document client: the
	/// algorithm by the client's index (0 AES, 1 DES, 2 TripleDES, 3 RC2, 4 Blowfish, 5 CAST5,
	/// 6 Rijndael, 7 Skipjack, 8 TEA, 9 Twofish), CBC with PKCS7 padding, with the key and IV given;
	/// a password goes through KeyGenerator.
	/// </summary>
	internal sealed class RequestWriter
	{
		private string inputFile = "", outputFile = "", password = "";
		private ByteStream inputStream;
		private bool closeInput, overwrite;
		private int algorithm;
		private byte[] key, iv;

		public RequestWriter(object owner, object options) { }

		/// <summary>Whether the input stream is closed at the end.</summary>
		public void mU(bool value) { this.closeInput = value; }
		/// <summary>The input stream.</summary>
		public void mE(ByteStream stream) { this.inputStream = stream; }
		/// <summary>The input file.</summary>
		public void T(string file) { this.inputFile = file ?? ""; }
		/// <summary>The output file.</summary>
		public void Z(string file) { this.outputFile = file ?? ""; }
		/// <summary>Whether an existing output file is overwritten.</summary>
		public void mm(bool value) { this.overwrite = value; }
		/// <summary>The algorithm index.</summary>
		public void G(int value) { this.algorithm = value; }
		/// <summary>The key.</summary>
		public void G(byte[] value) { this.key = value; }
		/// <summary>The IV.</summary>
		public void m(byte[] value) { this.iv = value; }
		/// <summary>The password the key and IV come from.</summary>
		public void mb(string value) { this.password = value ?? ""; }

		/// <summary>Encrypts.</summary>
		public void JX() { Run(true); }
		/// <summary>Decrypts.</summary>
		public void Jb() { Run(false); }

		private void Run(bool encrypt)
		{
			if (this.password.Length > 0)
			{
				KeyGenerator generator = new KeyGenerator();
				generator.i(this.password);
				generator.N(10, this.key, this.iv, false);
			}
			if (this.outputFile.Length > 0 && File.Exists(this.outputFile) && !this.overwrite)
				throw new DirectoryException(2801, "The output file " + this.outputFile + " exists.");
			byte[] input;
			if (this.inputStream != null)
			{
				MemoryStream data = new MemoryStream();
				byte[] chunk = new byte[8192];
				int n;
				while ((n = this.inputStream.gC(chunk, 0, chunk.Length)) > 0) data.Write(chunk, 0, n);
				if (this.closeInput) this.inputStream.Close();
				input = data.ToArray();
			}
			else input = File.ReadAllBytes(this.inputFile);
			File.WriteAllBytes(this.outputFile, Transform(input, encrypt));
		}

		private byte[] Transform(byte[] input, bool encrypt)
		{
			SymmetricAlgorithm framework = null;
			IBlockCipher engine = null;
			switch (this.algorithm)
			{
				case 0: framework = Aes.Create(); break;
				case 1: framework = DES.Create(); break;
				case 2: framework = TripleDES.Create(); break;
				case 3: framework = RC2.Create(); break;
				case 4: engine = new BlowfishEngine(); break;
				case 5: engine = new Cast5Engine(); break;
				case 6: framework = Rijndael.Create(); break;
				case 7: engine = new SkipjackEngine(); break;
				case 8: engine = new TeaEngine(); break;
				case 9: engine = new TwofishEngine(); break;
				default: throw new DirectoryException(2801, "Error when get decryptor.");
			}
			if (framework != null)
			{
				framework.Mode = CipherMode.CBC;
				framework.Padding = PaddingMode.PKCS7;
				using (ICryptoTransform transform = encrypt ? framework.CreateEncryptor(this.key, this.iv) : framework.CreateDecryptor(this.key, this.iv))
					return transform.TransformFinalBlock(input, 0, input.Length);
			}
			PaddedBufferedBlockCipher cipher = new PaddedBufferedBlockCipher(new CbcBlockCipher(engine), new Pkcs7Padding());
			cipher.Init(encrypt, new ParametersWithIV(new KeyParameter(this.key), this.iv));
			return cipher.DoFinal(input);
		}
	}
}

namespace ODataProvider
{
	/// <summary>The content of a document given as bytes (an upload of encoded content).</summary>
	internal sealed class BinaryStream : ByteStream
	{
		public BinaryStream(byte[] data) : base(new System.IO.MemoryStream(data ?? new byte[0])) { }
	}

	/// <summary>The file service the operations are handed: the name of a file from its path.</summary>
	internal sealed class FileService
	{
		public string QC(string path) { return System.IO.Path.GetFileName(path); }
	}
}

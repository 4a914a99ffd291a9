/*
 * Produces an RSA signature over a digest. Execute runs PrepareHash, which either hashes the input
 * file, byte array or caller stream with the id from SetHashAlgorithm, or requires a digest
 * already given through SetInput. Sign then loads the key from the key parts or a certificate and
 * signs that digest through RsaCipher, using PSS when UsePSS is on. With SetHashInput(true) the
 * digest and signature are kept in the text form of CryptoHelpers.EncodeIntoBuffer. Options go
 * through GetOption, and progress goes to an optional IOperationProgress.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace ODataProvider
{

	internal sealed class RsaProcessor : MimeContext
	{
		public RsaProcessor(object objFile, object obj) : base(obj)
		{
			var flag = objFile is IOperationProgress;
			if (flag)
			{
				progress = (IOperationProgress)objFile;
			}
			keySize = 1024;
			// The cipher must exist before Reset, which calls cipher.ResetAlgorithm; for a
			// provider instance that builds a fresh object of 1024 bits.
			cipher = new RsaCipher(CryptoHelpers.CreateAsymmetric("rsa"), keySize);
			saltLength = -1;
			usePss = false;
			checkDigestInfo = true;
			Reset();
            // Set after Reset, which does not touch mgf1Hash.
            mgf1Hash.O("SHA256");
		}

		public void SetInput(byte[] amt)
		{
			// Supplies a ready digest. InputSource is dropped so that, with no file or byte input
			// left, PrepareHash skips hashing and Sign uses these bytes.
			InputSource = null;
			inputData.yp();
			inputFile.X();
			hashValue.W(amt);
		}

		public byte[] GetOutput()
		{
			return output.m();
		}

		public void SetSignature(byte[] amt)
		{
			// Sign writes its result into this same buffer.
			output.W(amt);
		}

		public void SetHashAlgorithm(int type)
		{
			// Ids follow CryptoHelpers.GetHashName (0 SHA1 through 8 MD5SHA1), not HashProcessor's
			// table; Reset sets 2, SHA256.
			hashAlgorithm = type;
		}

		public void SetMemoryInput(byte[] amt)
		{
			hashValue.X();
			inputData.Y(amt);
		}

		public void SetInputFile(string fileName)
		{
			hashValue.X();
			// When both a file and memory input are set, OpenStreams reads the file.
			inputFile.O(fileName);
		}

		public void SetOutputFile(string fileName)
		{
			outputFile.O(fileName);
		}

		public void SetOverwrite(bool flag)
		{
			overwrite = flag;
		}

		public void SetHashInput(bool flag)
		{
			hashInput = flag;
		}

		public string GetMgf1Hash()
		{
			return mgf1Hash.l();
		}

		public void SetMgf1Hash(string str)
		{
			mgf1Hash.O(str);
		}

		public string GetOaepParams()
		{
			return oaepParams.l();
		}

		public void SetOaepParams(string str)
		{
			oaepParams.O(str);
		}

		public void SetCertificate(Certificate cert)
		{
			certificate = cert;
		}

		public Certificate GetCertificate()
		{
			return certificate;
		}

		protected internal override string GetOption(IParameterSource jma)
		{
			if (jma.r("UseOAEP"))
			{
				if (jma.m())
				{
					return useOaep + "";
				}
				useOaep = jma.s();
			}
			else if (jma.r("UsePSS"))
			{
				if (jma.m())
				{
					return usePss + "";
				}
				usePss = jma.s();
			}
			else if (jma.r("SaltLength"))
			{
				if (jma.m())
				{
					return saltLength + "";
				}
				saltLength = jma.c();
			}
			else if (jma.r("KeySize"))
			{
				if (jma.m())
				{
					return keySize + "";
				}
				// Only the number is stored here. It reaches a cipher only when the
				// UseFIPSCompliantAPI branch creates one, and LoadKey overwrites it with the
				// loaded key's size.
				keySize = jma.c();
			}
			else
			{
				// ExchangeAlgorithm and SignatureAlgorithm return fixed strings when read; a store
				// of either falls through the remaining names to base.GetOption.
				var flag = jma.r("ExchangeAlgorithm") && jma.m();
				if (flag)
				{
					return "RSA-PKCS1-KeyEx";
				}
				flag = jma.r("SignatureAlgorithm") && jma.m();
				if (flag)
				{
					return "http://www.w3.org/2000/09/xmldsig#rsa-sha1";
				}
				if (jma.r("CloseInputStreamAfterProcessing"))
				{
					if (jma.m())
					{
						return closeInputStream + "";
					}
					closeInputStream = jma.s();
				}
				else if (jma.r("CloseOutputStreamAfterProcessing"))
				{
					if (jma.m())
					{
						return closeOutputStream + "";
					}
					closeOutputStream = jma.s();
				}
				else if (jma.r("KeyFormat"))
				{
					if (jma.m())
					{
						return key.GetKeySize() + "";
					}
					// Stored in all three key-part objects but read back from key only.
					key.SetKeySize(jma.c());
					altKey2.SetKeySize(jma.c());
					altKey1.SetKeySize(jma.c());
				}
				else if (jma.r("UseFIPSCompliantAPI"))
				{
					if (jma.m())
					{
						return base.GetOption(jma);
					}
					// As in HashProcessor, the cipher is rebuilt only when the value differs from
					// MimeContext.dxd, after base.GetOption has run.
					var flag2 = MimeContext.dxd != jma.s();
					if (flag2)
					{
						base.GetOption(jma);
						cipher = new RsaCipher(CryptoHelpers.CreateAsymmetric("rsa"), keySize);
					}
				}
				else if (jma.r("MGF1HashAlgorithm"))
				{
					if (jma.m())
					{
						return (GetMgf1Hash() ?? "");
					}
					SetMgf1Hash(jma.b());
				}
				else if (jma.r("OAEPparams"))
				{
					if (jma.m())
					{
						return (GetOaepParams() ?? "");
					}
					SetOaepParams(jma.b());
				}
				else if (jma.r("CheckDigestInfo"))
				{
					if (jma.m())
					{
						return checkDigestInfo + "";
					}
					checkDigestInfo = jma.s();
				}
				else
				{
					return base.GetOption(jma);
				}
			}
			return "";
		}

		/// <summary>
		/// Each run hashes again whenever any input is set and loads the key again, so option and
		/// key changes made between runs apply.
		/// </summary>
		public void Execute()
		{
			PrepareHash();
			Sign();
		}

		protected internal void Reset()
		{
			// Keeps certificate, mgf1Hash, oaepParams, usePss, saltLength, checkDigestInfo,
			// keySize and the close-stream options. Key parts, inputs and outputs are reset,
			// streams opened here are closed, and the hash id goes back to 2.
			cipher.ResetAlgorithm();
			DataBuffer.yp();
			key.ClearAll();
			altKey1.ClearAll();
			altKey2.ClearAll();
			hashValue.X();
			output.X();
			inputData.yp();
			outputData.X();
			inputFile.X();
			outputFile.X();
			CloseStreams();
			hashAlgorithm = 2;
			useOaep = false;
			overwrite = false;
			hashInput = false;
			totalLength = 0L;
			processedLength = 0L;
		}

		/// <summary>
		/// Key parts win over a certificate: the certificate is used only when key.IsEmpty() is
		/// true, and having neither throws DirectoryException 102. keySize is refreshed from the
		/// loaded key.
		/// </summary>
		private void LoadKey()
		{
			var flag = certificate != null;
			RSAParameters parameters;
			var flag2 = key.IsEmpty() && !flag;
			if (flag2)
			{
				throw new DirectoryException(102, "No Key specified.");
			}
			parameters = default(RSAParameters);
			flag2 = flag && key.IsEmpty();
			if (flag2)
			{
				parameters = GetCertificateParameters(certificate, false);
			}
			else
			{
				key.ApplyTo(ref parameters);
			}
			try
			{
				cipher.LoadParameters(parameters);
			}
			catch (CryptographicException innerException)
			{
				throw new DirectoryException(innerException);
			}
			keySize = cipher.GetKeySize();
		}

		/// <summary>
		/// When any input is present the digest is computed into hashValue; with hashInput on it is
		/// then rewritten in encoded text, which Sign decodes again. Without input a digest must
		/// already be set, else DirectoryException 113 is thrown.
		/// </summary>
		private void PrepareHash()
		{
			var flag = inputFile.b() <= 0 && inputData.yz() <= 0 && InputSource == null;
			if (!flag)
			{
				ComputeInputHash(hashValue);
				flag = hashInput;
				if (flag)
				{
					var ioM = new ByteBuffer();
					CryptoHelpers.EncodeIntoBuffer(hashValue.m(), hashValue.b(), ioM);
					hashValue.X(ioM.m(), ioM.b());
				}
				return;
			}
			var flag2 = hashValue.b() <= 0;
			if (flag2)
			{
				throw new DirectoryException(113, "Input data or HashValue must be specified.");
			}
		}

		/// <summary>
		/// Any failure, not only CryptographicException, becomes DirectoryException 121.
		/// </summary>
		private RSAParameters GetCertificateParameters(Certificate cert, bool flag)
		{
			try
			{
				RSAParameters result = (RSAParameters)RsaKeyTools.Y(cert, flag);
				RsaKeyTools.kT(ref result);
				return result;
			}
			catch (Exception)
			{
				throw new DirectoryException(121, "The specified certificate is not suitable for this operation.");
			}

		}

		/// <summary>
		/// The overwrite check comes first, so nothing is opened when the output file exists and
		/// Overwrite is off. Streams created here are marked for CloseStreams to close; caller
		/// streams follow the two close-after-processing options. With no output file, output goes
		/// to an in-memory StreamBuffer.
		/// </summary>
		private void OpenStreams()
		{
			totalLength = (processedLength = 0L);
			var flag = outputStream == null && outputFile.b() > 0 && !overwrite && CryptoHelpers.FileExists(outputFile.l());
			if (flag)
			{
				throw new DirectoryException(111, "OutputFile already exists and Overwrite is False.");
			}
			closeInput = (closeOutput = false);
			var flag2 = InputSource == null;
			if (flag2)
			{
				closeInput = true;
				var flag3 = inputFile.b() > 0;
				if (flag3)
				{
					try
					{
						InputSource = new FileReadStream(inputFile.l());
					}
					catch (FileNotFoundException ex)
					{
                        throw new DirectoryException(305, "An I/O exception has occurred: " + DirectoryException.P(ex));
					}
				}
				else
				{
					InputSource = new ByteArrayStream(inputData.yB());
				}
			}
			else
			{
				closeInput = closeInputStream;
			}
			try
			{
				totalLength = InputSource.MU();
			}
			catch (IOException)
			{
				// An unreadable length sets -1, which turns off the percentage in ReportProgress.
				totalLength = -1L;
			}
			flag2 = outputStream == null;
			if (flag2)
			{
				closeOutput = true;
				var flag4 = outputFile.b() > 0;
				if (flag4)
				{
					try
					{
						outputStream = new FileWriteStream(outputFile.l());
					}
					catch (FileNotFoundException ex2)
					{
                        throw new DirectoryException(306, "An I/O exception has occurred: " + DirectoryException.P(ex2));
					}
				}
				else
				{
					outputStream = new StreamBuffer();
				}
			}
			else
			{
				closeOutput = closeOutputStream;
			}
		}

		private void CloseStreams()
		{
			try
			{
				var flag = closeInput && InputSource != null;
				if (flag)
				{
					InputSource.ME();
					InputSource = null;
				}
				flag = closeOutput && outputStream != null;
				if (flag)
				{
					var flag2 = outputStream is StreamBuffer;
					if (flag2)
					{
						// In-memory output is copied into outputData before the stream is closed
						// and dropped.
						outputData.W(((StreamBuffer)outputStream).ToBytes());
					}
					outputStream.ME();
					outputStream = null;
				}
			}
			catch (IOException)
			{
				throw new DirectoryException(304, "Error writing data.");
			}

		}

		/// <summary>
		/// Reads in 256 KiB chunks until a read returns zero or less; the final HashBlock call with
		/// an empty block then writes the digest to target. I/O errors become DirectoryException
		/// 104, cryptographic ones 106, and CloseStreams runs in every case.
		/// </summary>
		private void ComputeInputHash(ByteBuffer target)
		{
			var text = CryptoHelpers.GetHashName(hashAlgorithm);
			var array = new byte[262144];
			int num = 0;
			OpenStreams();
			try
			{
				HashAlgorithm digest = CryptoFactory.CreateHash(text);
				for (;;)
				{
					num = InputSource.MJ(array);
					if (num > 0)
					{
						CryptoHelpers.HashBlock(digest, array, num, false, target);
					}
					ReportProgress(num);
					if (num <= 0)
					{
						break;
					}
				}
				CryptoHelpers.HashBlock(digest, MimeContext.EmptyBytes, 0, true, target);
			}
			catch (IOException ex)
			{
				throw new DirectoryException(104, "An I/O exception has occurred: " + DirectoryException.P(ex));
			}
			catch (CryptographicException ex2)
			{
				throw new DirectoryException(106, DirectoryException.P(ex2));
			}
			finally
			{
				CloseStreams();
			}

		}

		private void Sign()
		{

			// With hashInput on, hashValue is decoded from text and the signature is encoded back
			// into output; otherwise the raw digest is signed and stored. An odd-length text
			// digest leaves ioM2 as constructed.
			var text = CryptoHelpers.GetHashName(hashAlgorithm);
			LoadKey();
			output.X();
			try
			{
				var flag = hashInput;
				if (flag)
				{
					var ioM = new ByteBuffer();
					var ioM2 = new ByteBuffer();
					CryptoHelpers.SetDecodedBytes(hashValue.l(), ioM2);
					ioM.W(cipher.SignHash2(ioM2.m(), text, usePss, saltLength));
					CryptoHelpers.EncodeIntoBuffer(ioM.m(), ioM.b(), output);
				}
				else
				{
					output.W(cipher.SignHash2(hashValue.m(), text, usePss, saltLength));
				}
			}
			catch (CryptographicException innerException)
			{
				throw new DirectoryException(innerException);
			}

        }

        /// <summary>
        /// Same arithmetic as HashProcessor.AdvanceProgress: integer percent capped at 100, -1 when
        /// totalLength is not above zero, and counts of zero or less ignored.
        /// </summary>
        public void ReportProgress(long num)
		{
			if (num <= 0L)
			{
				return;
			}
			processedLength += num;
			var num2 = -1;
			var flag = totalLength > 0L;
			if (flag)
			{
				num2 = (int)(processedLength * 100L / totalLength);
				var flag2 = num2 > 100;
				if (flag2)
				{
					num2 = 100;
				}
			}
			NotifyProgress(processedLength, num2);
		}

		/// <summary>
		/// Both callbacks do nothing unless the constructor received an IOperationProgress.
		/// </summary>
		public override void ReportError(int num, string str)
		{
			var flag = progress != null;
			if (flag)
			{
				progress.HH(num, str);
			}
		}

		public void NotifyProgress(long num, int num2)
		{
			var flag = progress != null;
			if (flag)
			{
				progress.HQ(num, num2);
			}
		}

		private bool useOaep = false;
		private bool usePss;
		private bool checkDigestInfo;
		private RsaKeyParts key = new RsaKeyParts();
		private RsaKeyParts altKey1 = new RsaKeyParts();
		private RsaKeyParts altKey2 = new RsaKeyParts();
		protected internal MemoryBuffer DataBuffer = new MemoryBuffer();
		private ByteBuffer output = new ByteBuffer();
		/// <summary>
		/// Digest to sign, either computed by PrepareHash or given through SetInput; it holds
		/// encoded text when hashInput is on.
		/// </summary>
		private ByteBuffer hashValue = new ByteBuffer();
		private MemoryBuffer inputData = new MemoryBuffer();
		private ByteBuffer outputData = new ByteBuffer();
		private int hashAlgorithm;
		private RsaCipher cipher;
		private Certificate certificate = null;
		private ByteBuffer inputFile = new ByteBuffer();
		private ByteBuffer outputFile = new ByteBuffer();
		private IOperationProgress progress = null;
		protected internal ByteStream InputSource = null;
		private ByteStream outputStream = null;
		/// <summary>
		/// 1024 from the constructor; LoadKey replaces it with the loaded key's size.
		/// </summary>
		private int keySize;
		/// <summary>
		/// -1 from the constructor; passed unchanged to the PSS path of RsaCipher.SignHash2.
		/// </summary>
		private int saltLength;
		private ByteBuffer oaepParams = new ByteBuffer();
		private ByteBuffer mgf1Hash = new ByteBuffer();
		private bool closeInput = false;
		private bool closeOutput = false;
		private bool closeInputStream = true;
		private bool closeOutputStream = true;
		private long totalLength;
		private long processedLength;
		private bool overwrite;
		private bool hashInput;
	}
}

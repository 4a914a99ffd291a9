/*
 * Encrypts or decrypts a byte stream with a selectable symmetric cipher, reading from a caller
 * stream, a file or an in-memory byte array and writing to a caller stream, a file or memory whose
 * bytes GetOutputBytes returns. Settings arrive through setters and the name-based ApplySetting.
 * Encrypt or Decrypt then runs Process, which opens the streams, feeds 256 KiB chunks to
 * ProcessBlock, makes one final ProcessBlock call and closes the streams. ProcessBlock builds the
 * cipher transform through PrepareTransform on the first chunk, keeps undecided bytes in
 * pendingBuffer between calls, and tracks progress in the state field. AES-GCM and ChaCha20 AEAD
 * add IV, additional-data and tag handling, and a key password replaces the set key and IV with
 * derived ones.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace GoogleSheets
{
	internal class SymmetricCryptoProcessor : ApiClientBase
	{
		/// <summary>
		/// Mapped to an algorithm name in InitializeAlgorithm; 6 and 11 are treated as stream
		/// ciphers, and 7 is the TEA family picked by variant.
		/// </summary>
		private int algorithmId;
		protected internal SymmetricAlgorithm Algorithm;
		private int paddingMode;
		private int cipherMode;
		private ICryptoTransform transform;
		/// <summary>
		/// Processing state: 0 means the transform must be built on the next ProcessBlock call, 1
		/// means a decrypt is still reading the IV prefix, and 2 or 3 mean an encrypt or decrypt
		/// run is under way. ResetProcessingState returns it to 0.
		/// </summary>
		private int state;

		private long totalBytes;
		private long processedBytes;
		private bool overwrite;
		private bool hexEncoding;
		/// <summary>
		/// Starting counter given only to ChaCha20, either as a plain stream cipher or in AEAD
		/// mode.
		/// </summary>
		private long initialCounter;
		private int teaRounds;
		private int xteaAlgorithm;
		/// <summary>
		/// Tag length in bits, 128 after ResetState; ProcessBlock divides it by 8 to find how many
		/// trailing input bytes are the tag.
		/// </summary>
		private int authTagLength;
		private bool chaChaAead;
		private int blockSize;
		private int keySize;
		private bool includeIv;
		private bool includeAuthTag;
		/// <summary>
		/// -1 means no explicit count, letting PrepareTransform choose 10 or 10000.
		/// </summary>
		private int keyPasswordIterations;
		private bool reserved;

		/// <summary>
		/// Nonce length in bytes, used by GetIvLength only for ChaCha20 (id 11); GCM is fixed at
		/// 12.
		/// </summary>
		private int ivLength;
		protected internal StringHolder Iv = new StringHolder();
		/// <summary>
		/// Iv is the configured or derived IV, while activeIv is the one actually given to the
		/// current transform and written as the IV prefix.
		/// </summary>
		protected internal StringHolder activeIv = new StringHolder();
		private StringHolder key = new StringHolder();
		private StringHolder inputData = new StringHolder();
		private StringHolder outputData = new StringHolder();
		private StringHolder inputFile = new StringHolder();
		private StringHolder outputFile = new StringHolder();
		private StringHolder keyPassword = new StringHolder();
		private IStream inputStream = null;
		private IStream outputStream = null;
		/// <summary>
		/// outputBuffer holds the output of a single ProcessBlock call; pendingBuffer carries bytes
		/// not yet passed to the transform from one call to the next.
		/// </summary>
		private ByteBuffer outputBuffer = new ByteBuffer();
		private ByteBuffer pendingBuffer = new ByteBuffer();
		private int variant = 0;
		private StringHolder additionalAuthDataBytes = new StringHolder();
		private StringHolder authTagBytes = new StringHolder();
		private StringHolder additionalAuthDataHex = new StringHolder();
		private StringHolder authTagHex = new StringHolder();
		/// <summary>
		/// Key recorded after the last GCM encryption setup, used with activeIv to refuse a
		/// repeated key and IV pair.
		/// </summary>
		private StringHolder lastKey = new StringHolder();
		private IProgressListener listener = null;
		/// <summary>
		/// Decided per run by OpenStreams: true for streams this object created, or the caller's
		/// close-after choice for supplied ones.
		/// </summary>
		private bool closeInput = false;
		private bool closeOutput = false;
		private bool closeInputAfter = true;
		private bool closeOutputAfter = true;
		private StringHolder keyPasswordAlgorithm = new StringHolder();
		private StringHolder keyPasswordSalt = new StringHolder();
		/// <summary>
		/// Keeps the listener only when the object implements IProgressListener. The algorithm is
		/// built before ResetState runs, so for id 7 the variant field's initial 0 selects xxtea;
		/// ResetState then fills defaults without rebuilding Algorithm.
		/// </summary>
		public SymmetricCryptoProcessor(object progressListener, object owner, int algorithm) : base(owner)
		{
			bool flag = !(progressListener is IProgressListener);
			if (!flag)
			{
				listener = (IProgressListener)progressListener;
			}
			algorithmId = algorithm;
			includeIv = false;
			includeAuthTag = false;
			reserved = false;
			chaChaAead = false;
			blockSize = 0;
			keySize = 0;
			ivLength = 12;
			SetKeyPasswordAlgorithm("MD5");
			InitializeAlgorithm();
			ResetState();
			SetPaddingMode(0);
		}
		public void SetIv(byte[] value)
		{
			// Changing key, IV, input or output sets state to 0, so the next ProcessBlock builds a
			// new transform instead of continuing an earlier run.
			ResetProcessingState();
			Iv.u(value);
		}
		public void SetKey(byte[] value)
		{
			ResetProcessingState();
			key.u(value);
		}
		public int GetCipherMode()
		{
			return cipherMode;
		}
		public void SetCipherMode(int value)
		{
			cipherMode = value;
		}
		public int GetPaddingMode()
		{
			return paddingMode;
		}
		public void SetPaddingMode(int value)
		{
			paddingMode = value;
		}
		public int GetBlockSize()
		{
			// A blockSize of 0 means unset, and the algorithm's default is reported instead;
			// GetKeySize applies the same rule to keySize.
			int size = blockSize == 0 ? GetDefaultBlockSize() : blockSize;
			return size;
		}
		public void SetBlockSize(int value)
		{
			blockSize = value;
		}
		public void SetFeedbackSize(int value)
		{
			Algorithm.FeedbackSize = value;
		}
		public int GetKeySize()
		{
			int size = keySize == 0 ? GetLegalKeySize() : keySize;
			return size;
		}
		public void SetKeySize(int value)
		{
			keySize = value;
		}
		public int GetLegalKeySize()
		{
			try
			{
				// Cipher errors about key size surface as ComponentException 108, as in
				// SetKeySizeChecked.
				return AlgorithmHelper.d(Algorithm);
			}
			catch (CryptographicException)
			{
				throw new ComponentException(108, "Key size is not valid for this algorithm.");
			}
		}
		public void SetKeySizeChecked(int value)
		{
			try
			{
				Algorithm.KeySize = value;
			}
			catch (CryptographicException)
			{
				throw new ComponentException(108, "Key size is not valid for this algorithm.");
			}
		}
		public void SetInputData(byte[] value)
		{
			ResetProcessingState();
			inputData.u(value);
		}
		public byte[] GetOutputBytes()
		{
			byte[] result = outputData.I();
			return result;
		}
		public void SetInputFile(string value)
		{
			ResetProcessingState();
			inputFile.K(value);
		}
		public void SetOutputFile(string value)
		{
			ResetProcessingState();
			outputFile.K(value);
		}
		public void SetAlgorithmId(int value)
		{
			algorithmId = value;
		}
		public int GetAlgorithmId()
		{
			return algorithmId;
		}
		public void SetOverwrite(bool value)
		{
			overwrite = value;
		}
		public bool GetIncludeIv()
		{
			return includeIv;
		}
		public void SetIncludeIv(bool value)
		{
			includeIv = value;
		}
		public bool GetIncludeAuthTag()
		{
			return includeAuthTag;
		}
		public void SetIncludeAuthTag(bool value)
		{
			includeAuthTag = value;
		}
		public void SetKeyPassword(string value)
		{
			keyPassword.K(value);
		}
		/// <summary>
		/// 0 selects xxtea, 1 xtea and 2 tea by name; any other value is stored but leaves
		/// Algorithm as it was. Algorithm is replaced even when algorithmId is not 7.
		/// </summary>
		public void SetVariant(int value)
		{
			variant = value;
			try
			{
				bool flag = !(variant == 0);
				if (!flag)
				{
					Algorithm = AlgorithmHelper.O("xxtea");
				}
				else
				{
					flag = !(variant == 1);
					if (!flag)
					{
						Algorithm = AlgorithmHelper.O("xtea");
					}
					else
					{
						flag = !(variant == 2);
						if (!flag)
						{
							Algorithm = AlgorithmHelper.O("tea");
						}
					}
				}
			}
			catch (CryptographicException ex)
			{
				throw new ComponentException(101, ex.Message);
			}
		}
		public int GetVariant()
		{
			return variant;
		}
		public void SetTeaRounds(int value)
		{
			teaRounds = value;
			// Rounds reach the algorithm only for tea (variant 2) and xtea (variant 1), each
			// through its own interface; for xxtea the value is only stored. ApplyVariantOptions
			// calls this again before each transform so a rebuilt algorithm gets the stored count.
			bool flag = !(variant == 2);
			if (!flag)
			{
				((IRoundsConfigurable)Algorithm).d(teaRounds);
			}
			else
			{
				flag = !(variant == 1);
				if (!flag)
				{
					((IXteaConfigurable)Algorithm).u(teaRounds);
				}
			}
		}
		public void SetInitialCounter(long value)
		{
			initialCounter = value;
		}
		public long GetInitialCounter()
		{
			return initialCounter;
		}
		public void SetKeyPasswordAlgorithm(string value)
		{
			keyPasswordAlgorithm.K(value);
		}
		public virtual void SetAuthTagBytes(byte[] value)
		{
			authTagBytes.u(value);
		}
		public virtual byte[] GetAuthTagBytes()
		{
			byte[] result = authTagBytes.I();
			return result;
		}
		public void SetAuthTag(string value)
		{
			// The text form ends up in authTagBytes, the field PrepareTransform checks before
			// decrypting and ProcessBlock fills after encrypting.
			authTagBytes.p();
			BufferUtil.u(value, authTagBytes);
		}
		public string GetAuthTag()
		{
			string result;
			// authTagHex is rebuilt from authTagBytes on every read, so it always follows the
			// latest tag.
			authTagHex.p();
			bool flag = !(authTagBytes.s() > 0);
			if (!flag)
			{
				BufferUtil.d(authTagBytes.I(), authTagBytes.s(), authTagHex);
			}
			result = authTagHex.W();
			return result;
		}
		public void SetAdditionalAuthData(string value)
		{
			additionalAuthDataHex.K(value);
		}
		public string GetAdditionalAuthData()
		{
			string result;
			// Text set directly wins; text is rebuilt from additionalAuthDataBytes only when no
			// text is held and bytes exist.
			bool flag = additionalAuthDataHex.s() > 0 || !(additionalAuthDataBytes.s() > 0);
			if (!flag)
			{
				BufferUtil.d(additionalAuthDataBytes.I(), additionalAuthDataBytes.s(), additionalAuthDataHex);
			}
			result = additionalAuthDataHex.W();
			return result;
		}
		public void SetCloseInputAfter(bool value)
		{
			closeInputAfter = value;
		}
		public void Encrypt()
		{
			Process(true);
		}
		public void Decrypt()
		{
			Process(false);
		}
		public virtual void Reset()
		{
			ResetState();
		}
		public void SetInputStream(IStream stream)
		{
			inputStream = stream;
		}
		public void SetOutputStream(IStream stream)
		{
			outputStream = stream;
		}
		/// <summary>
		/// Each recognized name follows one pattern: when args.O() is true the current value is
		/// returned as text, otherwise the argument is stored and an empty string returned.
		/// Unmatched names fall through to the base class, as do BlockSize for stream ciphers and
		/// IncludeIV for algorithm 6.
		/// </summary>
		protected internal override string ApplySetting(RequestArguments args)
		{
			bool flag = !args.p("CloseInputStreamAfterProcessing");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(closeInputAfter);
				}
				closeInputAfter = args.L();
				return "";
			}
			flag = !args.p("CloseOutputStreamAfterProcessing");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(closeOutputAfter);
				}
				closeOutputAfter = args.L();
				return "";
			}
			// Block size is not configurable here for ids 6 and 11, so such requests reach
			// base.ApplySetting.
			flag = !args.p("BlockSize") || IsStreamCipher();
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetBlockSize());
				}
				SetBlockSize(args.C());
				return "";
			}
			flag = !args.p("KeySize");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetKeySize());
				}
				SetKeySize(args.C());
				return "";
			}
			flag = !args.p("IncludeIV") || algorithmId == 6;
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetIncludeIv());
				}
				SetIncludeIv(args.L());
				return "";
			}
			flag = !args.p("IncludeAuthTag");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetIncludeAuthTag());
				}
				SetIncludeAuthTag(args.L());
				return "";
			}
			flag = !args.p("TeaRounds");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(teaRounds);
				}
				SetTeaRounds(args.C());
				return "";
			}
			flag = !args.p("XTEAAlgorithm");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(xteaAlgorithm);
				}
				xteaAlgorithm = args.C();
				return "";
			}
			flag = !args.p("KeyPasswordAlgorithm");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return (keyPasswordAlgorithm.W() ?? "");
				}
				SetKeyPasswordAlgorithm(args.I());
				return "";
			}
			flag = !args.p("UseFIPSCompliantAPI");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return base.ApplySetting(args);
				}
				// When the new value equals ApiClientBase.S nothing happens; otherwise the base
				// class stores it and InitializeAlgorithm builds a fresh Algorithm.
				flag = ApiClientBase.S == args.L();
				if (!flag)
				{
					base.ApplySetting(args);
					InitializeAlgorithm();
				}
				return "";
			}
			flag = !args.p("CipherMode");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetCipherMode());
				}
				SetCipherMode(args.C());
				return "";
			}
			flag = !args.p("KeyPasswordSalt");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return (keyPasswordSalt.W() ?? "");
				}
				keyPasswordSalt.K(args.I());
				return "";
			}
			// Both names address the same iteration count.
			flag = !args.p("DigestPasswordIterations") && !args.p("KeyPasswordIterations");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(keyPasswordIterations);
				}
				keyPasswordIterations = args.C();
				return "";
			}
			flag = !args.p("AdditionalAuthData");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return GetAdditionalAuthData();
				}
				SetAdditionalAuthData(args.I());
				return "";
			}
			flag = !args.p("AuthTag");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return GetAuthTag();
				}
				SetAuthTag(args.I());
				return "";
			}
			flag = !args.p("AuthTagLength");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(authTagLength);
				}
				authTagLength = args.C();
				return "";
			}
			flag = !args.p("InitialCounter");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(GetInitialCounter());
				}
				SetInitialCounter(args.F());
				return "";
			}
			flag = !args.p("IVLength");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(ivLength);
				}
				ivLength = args.C();
				return "";
			}
			flag = !args.p("ChaChaAEAD");
			if (!flag)
			{
				flag = !args.O();
				if (!flag)
				{
					return string.Concat(chaChaAead);
				}
				chaChaAead = args.L();
				return "";
			}
			return base.ApplySetting(args);
		}
		/// <summary>
		/// Besides running the holders, buffers and CloseStreams, sets 128-bit tags, 64 TEA rounds,
		/// padding 0 (PKCS7), cipher mode 0 (CBC), variant 0 and -1 iterations.
		/// keyPasswordAlgorithm, the close-after flags and Algorithm itself are left as they are.
		/// </summary>
		protected internal virtual void ResetState()
		{
			ResetProcessingState();
			inputData.p();
			outputData.p();
			inputFile.p();
			outputFile.p();
			outputBuffer.g();
			pendingBuffer.g();
			key.p();
			Iv.p();
			activeIv.p();
			lastKey.p();
			keyPassword.p();
			keyPasswordSalt.p();
			additionalAuthDataBytes.p();
			authTagBytes.p();
			additionalAuthDataHex.p();
			authTagHex.p();
			CloseStreams();
			totalBytes = 0L;
			processedBytes = 0L;
			authTagLength = 128;
			overwrite = false;
			hexEncoding = false;
			paddingMode = 0;
			cipherMode = 0;
			initialCounter = 0L;
			xteaAlgorithm = 0;
			teaRounds = 64;
			variant = 0;
			keyPasswordIterations = -1;
		}
		/// <summary>
		/// An id outside 0 to 11 or a CryptographicException during construction becomes
		/// ComponentException 101. For id 7 the choice is delegated to SetVariant with the current
		/// variant.
		/// </summary>
		protected internal virtual void InitializeAlgorithm()
		{
			try
			{
				int id = algorithmId;
				switch (id)
				{
				case 0:
					Algorithm = AlgorithmHelper.O("aes");
					break;
				case 3:
					Algorithm = AlgorithmHelper.O("des");
					break;
				case 4:
					Algorithm = AlgorithmHelper.O("idea");
					break;
				case 5:
					Algorithm = AlgorithmHelper.O("rc2");
					break;
				case 6:
					Algorithm = AlgorithmHelper.O("rc4");
					break;
				case 11:
					Algorithm = AlgorithmHelper.O("chacha20");
					break;
				case 8:
					Algorithm = AlgorithmHelper.O("3des");
					break;
				case 1:
					Algorithm = AlgorithmHelper.O("blowfish");
					break;
				case 9:
					Algorithm = AlgorithmHelper.O("twofish");
					break;
				case 2:
					Algorithm = AlgorithmHelper.O("cast5");
					break;
				case 7:
				{
					bool unsupported = variant != 0 && variant != 1 && !(variant == 2);
					if (!unsupported)
					{
						SetVariant(variant);
					}
					else
					{
						throw new ComponentException(101, "Unsupported algorithm");
					}
					break;
				}
				case 10:
					Algorithm = AlgorithmHelper.O("Rijndael");
					break;
				default:
					throw new ComponentException(101, "Unsupported algorithm");
				}
			}
			catch (CryptographicException ex)
			{
				throw new ComponentException(101, ex.Message);
			}
		}
		protected internal virtual void ApplyVariantOptions(bool encrypting)
		{
			bool flag = !(algorithmId == 7);
			if (!flag)
			{
				flag = !(variant == 0);
				if (!flag)
				{
					// XXTEA rejects block sizes above 2048 bits when padding is 0, 3 or 4 (PKCS7,
					// ANSIX923, ISO10126); Zeros and None still pass.
					flag = (GetBlockSize() <= 2048 || (GetPaddingMode() != 0 && GetPaddingMode() != 3 && !(GetPaddingMode() == 4)));
					if (!flag)
					{
						throw new ComponentException(119, "Invalid PaddingMode.");
					}
				}
				// Pushes the stored round count onto the algorithm in use, and for xtea also the
				// xteaAlgorithm setting.
				SetTeaRounds(teaRounds);
				flag = !(variant == 1);
				if (!flag)
				{
					((IXteaConfigurable)Algorithm).O(xteaAlgorithm);
				}
			}
		}
		private void OpenStreams()
		{
			// Progress counters restart with every run.
			totalBytes = (processedBytes = 0L);
			bool fromFile;
			// With no output stream, a named output file and Overwrite off, a true BufferUtil.O
			// result for the name raises 111 before anything is opened.
			bool flag = outputStream != null || outputFile.s() <= 0 || overwrite || !BufferUtil.O(outputFile.W());
			if (!flag)
			{
				throw new ComponentException(111, "OutputFile already exists and Overwrite is False.");
			}
			// Streams this method creates are always closed afterwards; caller-supplied streams
			// follow closeInputAfter and closeOutputAfter.
			closeInput = (closeOutput = false);
			fromFile = false;
			flag = !(inputStream == null);
			if (!flag)
			{
				closeInput = true;
				flag = inputFile.s() <= 0;
				if (!flag)
				{
					fromFile = true;
					try
					{
						inputStream = new FileReadStream(inputFile.W());
					}
					catch (FileNotFoundException ex)
					{
						throw new ComponentException(305, "An I/O exception has occurred: " + ComponentException.GetMessage(ex));
					}
				}
				else
				{
					// With neither stream nor file, the bytes given to SetInputData are read from
					// memory.
					inputStream = new MemoryInputSource(inputData.I());
				}
			}
			else
			{
				closeInput = closeInputAfter;
			}
			// totalBytes feeds progress percentages; if it cannot be measured it becomes -1 and
			// UpdateProgress reports -1 percent.
			try
			{
				flag = !fromFile;
				if (!flag)
				{
					totalBytes = BufferUtil.n(inputFile.W());
				}
				else
				{
					totalBytes = inputStream.ro();
				}
			}
			catch (IOException)
			{
				totalBytes = -1;
			}
			flag = !(outputStream == null);
			if (!flag)
			{
				closeOutput = true;
				flag = outputFile.s() <= 0;
				if (!flag)
				{
					try
					{
						outputStream = new FileOutputSink(outputFile.W());
					}
					catch (FileNotFoundException ex)
					{
						throw new ComponentException(306, "An I/O exception has occurred: " + ComponentException.GetMessage(ex));
					}
				}
				else
				{
					outputStream = new MemoryOutputSink();
				}
			}
			else
			{
				closeOutput = closeOutputAfter;
			}
		}
		/// <summary>
		/// Only streams flagged by OpenStreams are closed and nulled, so a caller stream kept open
		/// survives for the next run. Before a memory sink is closed its q() result is stored in
		/// outputData, where GetOutputBytes reads. An IOException while closing becomes 304.
		/// </summary>
		private void CloseStreams()
		{
			try
			{
				bool flag = closeInput && inputStream != null;
				if (flag)
				{
					inputStream.rZ();
					inputStream = null;
				}
				flag = (closeOutput && outputStream != null);
				if (!flag)
				{
					return;
				}
				flag = outputStream is MemoryOutputSink;
				if (flag)
				{
					outputData.u(((MemoryOutputSink)outputStream).q());
				}
				outputStream.rZ();

				outputStream = null;
			}
			catch (IOException)
			{
				throw new ComponentException(304, "Error writing data.");
			}
		}
		/// <summary>
		/// Builds the transform for one run: checks rules, may swap Algorithm for an AEAD or
		/// fallback class, applies modes and sizes, derives key and IV from a password, checks IV,
		/// key and tag, and finally creates the encryptor or decryptor.
		/// </summary>
		private void PrepareTransform(bool encrypting)
		{
			EnforceFipsRules();
			ApplyVariantOptions(encrypting);
			bool gcm = IsGcmMode();
			int aeadKind = GetAeadKind();
			// aead is true for GCM (kind 0) and ChaCha20 AEAD (kind 1); kind 2 is ordinary block
			// or stream use.
			bool aead = !(aeadKind == 2);
			bool flag = !aead;
			if (!flag)
			{
				flag = !gcm;
				if (!flag)
				{
					// If constructing the AEAD implementation throws, the earlier Algorithm is
					// kept and setup continues with it.
					try
					{
						Algorithm = AlgorithmHelper.O("aes-gcm");
					}
					catch (CryptographicException)
					{
					}
				}
				else
				{
					try
					{
						Algorithm = IAeadCipher.h(aeadKind);
					}
					catch (CryptographicException)
					{
					}
				}
			}
			else
			{
				// With ApiClientBase.S set and AES, cipher mode 3, or mode 7 with padding 2,
				// switches to ManagedFallbackCipher.
				flag = !ApiClientBase.S || algorithmId != 0 || 3 != cipherMode && (7 != cipherMode || 2 != paddingMode);
				if (!flag)
				{
					Algorithm = new ManagedFallbackCipher();
				}
			}
			// Mode, padding, sizes and feedback are applied after any swap so they land on the
			// algorithm actually used; key and block sizes are written only when they differ from
			// the defaults.
			ApplyCipherMode(cipherMode);
			ApplyPaddingMode(paddingMode);
			flag = !IsKeySizeOverridden();
			if (!flag)
			{
				SetKeySizeChecked(keySize);
			}
			flag = !IsBlockSizeOverridden();
			if (!flag)
			{
				ApplyBlockSize(blockSize);
			}

			ApplyFeedbackSize();
			try
			{
				// Sizes in bytes: a 256-bit key with a 128-bit block gives keyLength 32 and ivSize
				// 16, while GCM gives ivSize 12 whatever the block size.
				int keyLength = GetKeySize() / 8;
				int ivSize = GetIvLength(GetBlockSize());
				// A key password takes precedence over SetKey and SetIv, since the derived bytes
				// become key and Iv.
				flag = keyPassword.s() > 0;
				if (flag)
				{
					byte[] derivedKey = new byte[keyLength];
					byte[] derivedIv = new byte[ivSize];
					ValidateKeyPasswordAlgorithm();
					StringHolder algorithmName = new StringHolder();
					algorithmName.K(keyPasswordAlgorithm.W());
					// The name loses '-' and '_' before use, so HMAC-SHA256 and HMAC_SHA256 reach
					// the deriver alike.
					algorithmName.F("-", "");
					algorithmName.F("_", "");
					algorithmName.j();
					int iterations = 0;
					// Without an explicit count, 10 iterations are used, or 10000 when the name
					// test for HMAC succeeds.
					flag = keyPasswordIterations == -1;
					if (!flag)
					{
						iterations = keyPasswordIterations;
					}
					else
					{
						iterations = 10;

						flag = algorithmName.z("HMAC") < 0;
						if (!flag)
						{
							iterations = 10000;
						}
					}

					StringHolder salt = new StringHolder();
					// A salt reaches the deriver only when keyPasswordSalt has at least two
					// characters and both leading ones pass BufferUtil.C; otherwise no salt is
					// given.
					flag = keyPasswordSalt.s() < 2 || !BufferUtil.C(keyPasswordSalt.Nq(0)) || !BufferUtil.C(keyPasswordSalt.Nq(1));
					if (!flag)
					{
						salt.u(TextCodec.m(8, keyPasswordSalt.I()));
					}

					KeyDerivation deriver = new KeyDerivation();
					flag = salt.s() <= 0;
					if (!flag)
					{
						deriver.u(salt.I());
					}

					deriver.p(algorithmName.W());
					deriver.E(keyPassword.W());
					deriver.h(iterations, derivedKey, derivedIv);
					Iv.n(derivedIv, ivSize);
					key.n(derivedKey, keyLength);
				}

				// Refuses a GCM encryption when the activeIv and lastKey checks against the
				// current Iv and key both pass; lastKey is recorded only during GCM encryption
				// setup.
				flag = gcm && encrypting && activeIv.g(Iv.I(), Iv.s()) && lastKey.g(key.I(), key.s());
				if (flag)
				{
					throw new ComponentException(129, "Cannot reuse IV for AES GCM encryption.");
				}

				flag = key.s() > 0;
				if (!flag)
				{
					throw new ComponentException(102, "No Key specified.");
				}
				AlgorithmHelper.y(Algorithm, key.I());
				activeIv.Nh(Iv);
				// ECB (mode 1) and algorithm 6 take no IV. Otherwise a missing IV is an error when
				// decrypting; when encrypting, activeIv and ivSize go to BufferUtil.B, and
				// activeIv is what the IncludeIV prefix later writes.
				flag = algorithmId == 6 || GetCipherMode() == 1;
				if (!flag)
				{
					flag = activeIv.s() > 0;
					if (!flag)
					{
						flag = encrypting;
						if (!flag)
						{
							throw new ComponentException(103, "IV must be specified.");
						}

						BufferUtil.B(activeIv, ivSize);
					}

				}

				flag = activeIv.s() > 0;
				if (flag)
				{
					flag = !aead;
					if (!flag)
					{
						// AEAD ciphers judge the IV themselves; a rejected one gives 123.
						flag = ((IAeadCipher)Algorithm).g(activeIv.I());
						if (!flag)
						{
							throw new ComponentException(123, "Specified IV is not a valid size for this algorithm.");
						}
					}
					else
					{
						Algorithm.IV = activeIv.I();
					}

				}

				flag = !aead;
				if (!flag)
				{
					// Hex text set for the additional data takes precedence and is turned into
					// bytes on every setup; text failing the check gives 127.
					flag = additionalAuthDataHex.s() > 0;
					if (flag)
					{
						flag = BufferUtil.d(additionalAuthDataHex.W());
						if (!flag)
						{
							throw new ComponentException(127, "AdditionalAuthData must be hex encoded.");
						}

						additionalAuthDataBytes.p();
						BufferUtil.u(additionalAuthDataHex.W(), additionalAuthDataBytes);
					}

					((IAeadCipher)Algorithm).u(additionalAuthDataBytes.I());
					flag = !encrypting;
					if (!flag)
					{
						flag = !gcm;
						if (!flag)
						{
							lastKey.K(key.W());
						}
					}
					else
					{
						// Decryption needs a tag, either set beforehand or, with IncludeAuthTag,
						// taken from the end of the input by ProcessBlock; neither gives 126.
						flag = authTagBytes.s() > 0;
						if (!flag)
						{
							flag = includeAuthTag;
							if (!flag)
							{
								throw new ComponentException(126, "AuthTag must be specified.");
							}

						}
						else
						{
							try
							{
								((IAeadCipher)Algorithm).O(authTagBytes.I());
							}
							catch (CryptographicException ex)
							{
								throw new ComponentException(125, ComponentException.GetMessage(ex));
							}

						}

					}

					// A zero or negative authTagLength leaves the cipher's own tag length in
					// place.
					flag = authTagLength <= 0;
					if (!flag)
					{
						try
						{
							((IAeadCipher)Algorithm).E(authTagLength);
						}
						catch (CryptographicException ex)
						{
							throw new ComponentException(125, ComponentException.GetMessage(ex));
						}

					}

				}

				flag = aead;
				if (!flag)
				{
					// Only ChaCha20 (id 11) as a plain stream cipher takes the initial counter
					// here; AEAD ChaCha20 takes it in the other branch.
					flag = !(algorithmId == 11);
					if (!flag)
					{
						((ICounterSetter)Algorithm).Sc(GetInitialCounter());
					}

					flag = !encrypting;
					if (!flag)
					{
						transform = Algorithm.CreateEncryptor();
					}
					else
					{
						transform = Algorithm.CreateDecryptor();
					}

				}
				else
				{
					flag = !chaChaAead;
					if (!flag)
					{
						((IChaChaAeadSetter)Algorithm).F(GetInitialCounter());
					}

					flag = !encrypting;
					if (!flag)
					{
						transform = ((IAeadCipher)Algorithm).CreateEncryptor();
					}
					else
					{
						transform = ((IAeadCipher)Algorithm).CreateDecryptor();
					}

				}
			}
			catch (CryptographicException ex)
			{
				throw new ComponentException(ex);
			}
		}
		/// <summary>
		/// Called once per chunk with isFinal false and once at the end with isFinal true and no
		/// data; returns only the output produced by this call.
		/// </summary>
		private byte[] ProcessBlock(bool encrypting, byte[] data, int length, bool isFinal)
		{
			int blockBytes;
			int ivSize;
			int offset = 0;
			int count = 0;
			int tagBytes = authTagLength / 8;
			int written = 0;
			bool gcm = IsGcmMode();
			bool streamCipher = IsStreamCipher();
			int aeadKind = GetAeadKind();
			bool aead = !(aeadKind == 2);
			outputBuffer.g();
			// Switching direction while a run is under way (state 2 versus 3) starts over with a
			// new transform.
			bool flag = state != 2 && state != 3 || state == (encrypting ? 2 : 3);
			if (!flag)
			{
				state = 0;
			}

			// An encrypt call arriving while a decrypt was still reading the IV prefix also starts
			// over.
			flag = encrypting || !(state == 1);
			if (!flag)
			{
				state = 0;
			}

			blockBytes = GetBlockSize() / 8;
			ivSize = GetIvLength(GetBlockSize());
			flag = state != 0 && !(state == 1);
			if (!flag)
			{
				// Only decryption with IncludeIV reads the IV from the first ivSize input bytes.
				flag = (!includeIv ? true : encrypting);
				if (!flag)
				{
					flag = !(state == 0);
					if (!flag)
					{
						Iv.p();
						state = 1;
					}

					offset = 0;
					// IV bytes may span calls: with ivSize 16 and a 10-byte chunk, Iv gets 10
					// bytes and the method returns early in state 1; the next call takes 6 more
					// before processing the rest of that chunk.
					while (Iv.s() < ivSize && offset < length)
					{
						Iv.m(data[offset++]);
					}

					flag = Iv.s() >= ivSize;
					if (!flag)
					{
						byte[] empty = ApiClientBase.Y;

						return empty;
					}

					// The IV bytes are removed so only ciphertext reaches pendingBuffer.
					length -= offset;
					byte[] remaining = new byte[length];
					XmppHashUtil.m(data, offset, remaining, 0, length);
					data = remaining;
				}

				PrepareTransform(encrypting);
				pendingBuffer.g();
				// Encryption with IncludeIV writes the IV ahead of the ciphertext, matching what
				// decryption strips.
				flag = includeIv && encrypting;
				if (flag)
				{
					outputBuffer.W(activeIv.I(), activeIv.s());
				}

				state = (encrypting ? 2 : 3);
			}

			pendingBuffer.n(data, length);
			// count is how many pending bytes go through TransformBlock now. Block ciphers keep at
			// least one block back for TransformFinalBlock's padding: with 16-byte blocks and 40
			// pending, (40/16-1)*16 = 16 go now and 24 wait. AEAD decryption with a trailing tag
			// also keeps the tag back: 16-byte tag, 100 pending gives (84/16-1)*16 = 64. Stream
			// ciphers send everything.
			flag = !gcm || encrypting || !includeAuthTag;
			if (!flag)
			{
				count = ((pendingBuffer.d() - tagBytes) / blockBytes - 1) * blockBytes;
			}
			else
			{
				flag = !aead || encrypting || !includeAuthTag;
				if (!flag)
				{
					count = ((pendingBuffer.d() - authTagLength / 8) / blockBytes - 1) * blockBytes;
				}
				else
				{
					flag = !streamCipher;
					if (!flag)
					{
						count = pendingBuffer.d();
					}
					else
					{
						count = (pendingBuffer.d() / blockBytes - 1) * blockBytes;
					}

				}
			}

			// Zero or negative counts, such as one block or less pending, leave everything for a
			// later call.
			flag = count <= 0;
			if (!flag)
			{
				try
				{
					byte[] block = new byte[count];
					written = transform.TransformBlock(pendingBuffer.W(), 0, count, block, 0);
					outputBuffer.n(block, written);
				}
				catch (Exception ex)
				{
					throw new ComponentException(0, ComponentException.GetMessage(ex));
				}

				pendingBuffer.g(count);
			}

			// On the final call the remaining bytes go through TransformFinalBlock. For AEAD
			// decryption with IncludeAuthTag the last tagBytes of them are given to the transform
			// as the tag and left out of the ciphertext; fewer than tagBytes bytes gives 128.
			flag = !isFinal;
			if (!flag)
			{
				count = pendingBuffer.d();
				flag = !aead || encrypting || !includeAuthTag;
				if (!flag)
				{
					flag = count >= tagBytes;
					if (!flag)
					{
						throw new ComponentException(128, "No AuthTag found!");
					}

					count -= tagBytes;
					((IAuthTagProvider)transform).QZ(pendingBuffer.y(count));
				}

				try
				{
					byte[] finalBlock = transform.TransformFinalBlock(pendingBuffer.W(), 0, count);
					outputBuffer.n(finalBlock, finalBlock.Length);
				}
				catch (Exception ex)
				{
					// Error code 2001 from the cipher is reported as 128, Invalid cipher text;
					// other codes pass through unchanged.
					int code = ComponentException.CodeOf(ex);
					flag = !(code == 2001);
					if (!flag)
					{
						throw new ComponentException(128, "Invalid cipher text.");
					}

					throw new ComponentException(code, ComponentException.GetMessage(ex));
				}

				// Back to state 0, so the next run builds a fresh transform.
				ResetProcessingState();
				// After AEAD encryption the transform's tag is kept in authTagBytes for GetAuthTag
				// and, with IncludeAuthTag, also appended after the ciphertext.
				flag = !aead || !encrypting;
				if (!flag)
				{
					authTagBytes.p();
					byte[] tag = ((IAuthTagProvider)transform).QJ();
					flag = !includeAuthTag;
					if (!flag)
					{
						outputBuffer.F(tag);
					}

					authTagBytes.n(tag, tag.Length);
				}

			}

			byte[] result = outputBuffer.W();
			return result;
		}
		/// <summary>
		/// Reads 262144-byte chunks until a read returns 0 or less, reporting positive counts as
		/// progress, then always makes the final ProcessBlock call, so encrypting empty input still
		/// emits padding and any IV prefix. Streams are closed in finally even when processing
		/// fails.
		/// </summary>
		private void Process(bool encrypting)
		{
			byte[] buffer = new byte[262144];
			int read = 0;
			StringHolder encoded = new StringHolder();
			OpenStreams();
			try
			{
				bool flag;
				do
				{
					read = inputStream.ro(buffer);
					flag = read <= 0;
					if (!flag)
					{
						// With hexEncoding, encryption passes each processed chunk through
						// BufferUtil.d before writing, and decryption passes the raw read through
						// BufferUtil.R before ProcessBlock, mirroring each other.
						flag = !hexEncoding;
						if (!flag)
						{
							encoded.p();
							flag = !encrypting;
							if (!flag)
							{
								byte[] processed = ProcessBlock(encrypting, buffer, read, false);
								BufferUtil.d(processed, processed.Length, encoded);

								outputStream.PS(encoded.I(), 0, encoded.s());
							}
							else
							{
								BufferUtil.R(buffer, 0, read, encoded);
								outputStream.re(ProcessBlock(encrypting, encoded.I(), encoded.s(), false));
							}

						}
						else
						{
							outputStream.re(ProcessBlock(encrypting, buffer, read, false));
						}

					}

					UpdateProgress(read);
					flag = read > 0;
				}
				while (flag);
				// After the loop read is never positive, so decryption stops with 112 unless the
				// transform was started (state 3) or the algorithm is 6. Decrypting with IncludeIV
				// input shorter than the IV leaves state 1 and fails here.
				flag = (read > 0 || encrypting || state == 3 || algorithmId == 6);
				if (!flag)
				{
					throw new ComponentException(112, "Input cannot be empty.");
				}

				buffer = ProcessBlock(encrypting, ApiClientBase.Y, 0, true);
				// Only the encrypt side of the hex path converts the final block; otherwise the
				// bytes are written as they are.
				flag = (hexEncoding && encrypting);
				if (!flag)
				{
					encoded.u(buffer);
				}
				else
				{
					encoded.p();
					BufferUtil.d(buffer, buffer.Length, encoded);
				}

				outputStream.PS(encoded.I(), 0, encoded.s());
			}
			catch (IOException ex)
			{
				throw new ComponentException(104, "An I/O exception has occurred: " + ComponentException.GetMessage(ex));
			}
			finally
			{
				CloseStreams();
			}
		}
		private void ResetProcessingState()
		{
			state = 0;
		}
		/// <summary>
		/// Maps 0 to 4 to PKCS7, Zeros, None, ANSIX923 and ISO10126 and hands the choice to
		/// AlgorithmHelper.R with the algorithm.
		/// </summary>
		private void ApplyPaddingMode(int mode)
		{
			ResetProcessingState();
			PaddingMode padding = (PaddingMode)(-1);
			bool flag = !(mode == 0);
			if (!flag)
			{
				padding = PaddingMode.PKCS7;
			}
			else
			{
				flag = !(mode == 1);
				if (!flag)
				{
					padding = PaddingMode.Zeros;
				}
				else
				{
					flag = !(mode == 2);
					if (!flag)
					{
						padding = PaddingMode.None;
					}
					else
					{
						flag = !(mode == 3);
						if (!flag)
						{
							padding = PaddingMode.ANSIX923;
						}
						else
						{
							flag = !(mode == 4);
							if (!flag)
							{
								padding = PaddingMode.ISO10126;
							}
						}
					}
				}
			}
			AlgorithmHelper.R(Algorithm, padding);
		}
		/// <summary>
		/// Modes 5 and 7 share OFB and CFB with 2 and 3 and differ only by the 8-bit feedback
		/// ApplyFeedbackSize sets. Mode 6 sets nothing because GCM runs through the AEAD cipher,
		/// and unknown modes give 101.
		/// </summary>
		private void ApplyCipherMode(int mode)
		{
			ResetProcessingState();
			CipherMode cipher;
			switch (mode)
			{
			case 0:
				cipher = CipherMode.CBC;
				break;
			case 1:
				cipher = CipherMode.ECB;
				break;
			case 2:
			case 5:
				cipher = CipherMode.OFB;
				break;
			case 3:
			case 7:
				cipher = CipherMode.CFB;
				break;
			case 4:
				cipher = CipherMode.CTS;
				break;
			case 6:
				return;
			default:
				throw new ComponentException(101, "Invalid CipherMode.");
			}
			AlgorithmHelper.F(Algorithm, cipher);
		}
		/// <summary>
		/// The name passes the 'hmac' test together with one of the listed digest tests, or passes
		/// one of the d checks for sha1, md5 or md2; anything else raises 101.
		/// </summary>
		private void ValidateKeyPasswordAlgorithm()
		{
			StringHolder name = new StringHolder();
			name.K(keyPasswordAlgorithm.W());
			name.m();
			bool flag = name.z("hmac") != 0 || (name.z("ripemd160") < 0 && name.z("sha1") < 0 && name.z("md5") < 0 && name.z("sha224") < 0 && name.z("sha256") < 0 && name.z("sha384") < 0 && name.z("sha512") < 0);
			if (flag)
			{
				flag = (name.d("sha1") || name.d("md5") || name.d("md2"));
				if (!flag)
				{
					throw new ComponentException(101, "Invalid KeyPasswordAlgorithm.");
				}

			}
		}
		/// <summary>
		/// GCM always uses 12 bytes, ChaCha20 uses ivLength, and every other cipher uses one block:
		/// 128 bits gives 16 bytes, 64 bits gives 8.
		/// </summary>
		private int GetIvLength(int bits)
		{
			int length;
			bool flag = !IsGcmMode();
			if (!flag)
			{
				length = 12;
			}
			else
			{
				flag = !(algorithmId == 11);
				if (!flag)
				{
					length = ivLength;
				}
				else
				{
					length = bits / 8;
				}

			}
			return length;
		}
		/// <summary>
		/// GCM means cipher mode 6 on AES (id 0) only; mode 6 on another algorithm is not AEAD and
		/// leaves the algorithm's mode as it was.
		/// </summary>
		private bool IsGcmMode()
		{
			bool result = cipherMode == 6 && algorithmId == 0;
			return result;
		}
		/// <summary>
		/// 0 is AES-GCM, 1 is ChaCha20 with ChaChaAEAD on, 2 is non-AEAD use; GCM wins the check
		/// first.
		/// </summary>
		private int GetAeadKind()
		{
			int kind;
			bool flag = !IsGcmMode();
			if (!flag)
			{
				kind = 0;
			}
			else
			{
				flag = (algorithmId != 11 || !chaChaAead);
				if (!flag)
				{
					kind = 1;
				}
				else
				{
					kind = 2;
				}

			}
			return kind;
		}
		private bool IsStreamCipher()
		{
			bool result = (algorithmId == 6 || algorithmId == 11);
			return result;
		}
		/// <summary>
		/// Only a nonzero size that differs from the default counts, so setting the default value
		/// explicitly leaves Algorithm untouched; IsKeySizeOverridden follows the same rule.
		/// </summary>
		private bool IsBlockSizeOverridden()
		{
			bool result = blockSize > 0 && !(blockSize == GetDefaultBlockSize());
			return result;
		}
		private bool IsKeySizeOverridden()
		{
			bool result = keySize > 0 && !(keySize == GetLegalKeySize());
			return result;
		}
		private int GetDefaultBlockSize()
		{
			int size = AlgorithmHelper.L(Algorithm);
			return size;
		}
		/// <summary>
		/// Invalid sizes give 107. The IV holders are then sized by Nm with the IV length for the
		/// new block size, and feedback is set to the full block.
		/// </summary>
		private void ApplyBlockSize(int size)
		{
			try
			{
				Algorithm.BlockSize = size;
			}
			catch (CryptographicException)
			{
				throw new ComponentException(107, "Block size is not valid for this algorithm.");
			}
			int length = GetIvLength(size);
			Iv.Nm(length);
			activeIv.Nm(length);
			SetFeedbackSize(size);
		}
		/// <summary>
		/// Modes 5 and 7 use 8-bit feedback, modes 2 and 3 the full block, e.g. 128 bits for AES;
		/// other modes keep the algorithm's value.
		/// </summary>
		private void ApplyFeedbackSize()
		{
			bool flag = GetCipherMode() != 5 && !(GetCipherMode() == 7);
			if (!flag)
			{
				SetFeedbackSize(8);
			}
			else
			{
				flag = (GetCipherMode() != 2 && !(GetCipherMode() == 3));
				if (!flag)
				{
					SetFeedbackSize(GetBlockSize());
				}

			}
		}
		/// <summary>
		/// Applies only when ApiClientBase.S is set. Then only algorithm 0 is allowed, cipher modes
		/// 4 (CTS) and 2 (OFB) are refused, and with a key password its algorithm name must pass
		/// the R check against one of five names. Each violation raises 501.
		/// </summary>
		internal void EnforceFipsRules()
		{
			bool flag = ApiClientBase.S;
			if (flag)
			{
				flag = GetAlgorithmId() == 0;
				if (!flag)
				{
					throw new ComponentException(501, "This algorithm is not FIPS compliant.");
				}

				flag = (GetCipherMode() != 4 && !(GetCipherMode() == 2));
				if (!flag)
				{
					throw new ComponentException(501, "CTS and OFB are not supported in FIPS compliant mode.");
				}

				flag = keyPassword.s() > 0;
				if (flag)
				{
					flag = (keyPasswordAlgorithm.R("HMAC-SHA1") || keyPasswordAlgorithm.R("HMAC-SHA256") || keyPasswordAlgorithm.R("HMAC-SHA384") || keyPasswordAlgorithm.R("HMAC-SHA512") || keyPasswordAlgorithm.R("SHA1"));
					if (!flag)
					{
						StringHolder message = new StringHolder();
						message.s("The KeyPasswordAlgorithm %s is not supported in FIPS compliant mode. The supported KeyPasswordAlgorithm are: ", new object[]
							{
								keyPasswordAlgorithm.W()
							});
						message.j("SHA1, ");
						message.j("HMAC-SHA1, HMAC-SHA256, HMAC-SHA384, and HMAC-SHA512.");
						throw new ComponentException(501, message.W());
					}

				}

			}
		}
		/// <summary>
		/// Counts at or below zero, such as the closing read of 0, are ignored. With 300 of 1200
		/// bytes done the percent is 300*100/1200 = 25; values above 100 are capped, and an unknown
		/// total gives -1.
		/// </summary>
		public virtual void UpdateProgress(long count)
		{
			int percent;
			bool flag = count > 0L;
			if (flag)
			{
				processedBytes += count;
				percent = -1;
				flag = totalBytes <= 0L;
				if (!flag)
				{
					percent = (int)(processedBytes * 100L / totalBytes);
					flag = percent <= 100;
					if (!flag)
					{
						percent = 100;
					}
				}

				RaiseProgress(processedBytes, percent);
			}
		}
		/// <summary>
		/// Messages and progress reach the listener only when the constructor received one;
		/// otherwise they are dropped.
		/// </summary>
		public override void ReportMessage(int code, string message)
		{
			bool flag = listener != null;
			if (flag)
			{
				listener.b(code, message);
			}
		}
		public virtual void RaiseProgress(long bytes, int percent)
		{
			bool flag = listener != null;
			if (flag)
			{
				listener.q(bytes, percent);
			}
		}
	}
}

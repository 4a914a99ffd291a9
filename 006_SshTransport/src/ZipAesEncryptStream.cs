/*
 * Turns plain bytes into a password-protected Zip AES entry body written on top of another
 * ZipWriteStream. The constructor gets the keys from AesKeyData, builds Encryptor and
 * Authenticator, and writes Salt and then PasswordVerifier to Output before any data. Write passes
 * each complete 16-byte block through Encryptor.f in place, feeds the resulting block to
 * Authenticator and forwards it to Output. Up to 15 leftover bytes stay in buffer between calls.
 * Finish or GetOutputStream handles the leftover bytes and appends 10 bytes taken from the
 * Authenticator result; after that, Write and a second Finish throw.
 */
using System;

namespace SshTransport {
	internal sealed class ZipAesEncryptStream : ZipWriteStream {
		internal ZipWriteStream Output           = null;
		internal byte[] EncryptionKey            = null;
		internal byte[] AuthenticationKey        = null;
		internal byte[] Salt                     = null;
		internal byte[] PasswordVerifier         = null;
		internal AesEncryptor Encryptor          = null;
		internal Sha1Engine Authenticator        = null;
		/// <summary>
		/// Counts only the bytes this class adds: salt and verifier in the constructor, plus 10
		/// trailer bytes. Write leaves it unchanged.
		/// </summary>
		internal int BytesWritten                = 0;
		internal bool finished                   = false;
		/// <summary>
		/// Holds an incomplete block between Write calls; bufferedCount gives how many leading
		/// bytes are valid, from 0 to 15 after Write returns.
		/// </summary>
		internal byte[] buffer                   = new byte[16];
		internal int bufferedCount               = 0;
		/// <summary>
		/// keyData.P is given the password and an AesKeySpec for keyStrength, and its results fill
		/// the four key fields. Any failure while building the engines surfaces as an IOException.
		/// </summary>
		private void InitializeKeys(int keyStrength, byte[] password, AesKeyData keyData) {
			AesKeySpec spec = new AesKeySpec(keyStrength);
			keyData.P(password, spec);
			Salt              = keyData.S();
			EncryptionKey     = keyData.r();
			AuthenticationKey = keyData.E();
			PasswordVerifier  = keyData.n();
			try
			{
				this.Encryptor = new AesEncryptor(EncryptionKey);
				Authenticator  = new Sha1Engine(AuthenticationKey);
				// Authenticator is initialized once here, and every later block joins the same
				// running state, so one stream object covers one entry.
				Authenticator.Initialize();
			}
			catch (System.Exception error)
			{
				throw new System.IO.IOException(CryptoWrapException.GetMessage(error));
			}
		}
		public ZipAesEncryptStream(ZipWriteStream output, int keyStrength, byte[] password, AesKeyData keyData) {
			Output = output;
			try
			{
				InitializeKeys(keyStrength, password, keyData);
			}
			catch (System.Exception error)
			{
				throw new System.IO.IOException(CryptoWrapException.GetMessage(error));
			}
			// Salt goes first, then the verifier; these bytes go straight to Output without
			// passing through Encryptor or Authenticator.
			output.Write(Salt, 0, Salt.Length);
			output.Write(PasswordVerifier, 0, PasswordVerifier.Length);
			BytesWritten += Salt.Length + PasswordVerifier.Length;
		}
		public int GetBytesWritten() {
			return BytesWritten;
		}
		public void SetLeaveOpen(bool leaveOpen) {
		}
		public void Write(byte[] data, int offset, int length) {
			if (finished)
			{
				throw new System.IO.IOException("Zip AES output was already finished.");
			}
			try
			{
				// Example: with 10 bytes buffered and a 30-byte write, fill is 6 and the buffer
				// reaches 16 and is sent. Of the 24 bytes left, 16 go out as one whole block and
				// the last 8 are buffered.
				if (this.bufferedCount > 0)
				{
					int fill = 16 - this.bufferedCount;
					// A short write that cannot complete the block only extends the buffer; length
					// then drops to 0 and the step below is skipped.
					if (length < fill)
					{
						fill = length;
					}
					ArrayUtil.Copy(data, offset, buffer, this.bufferedCount, fill);
					this.bufferedCount += fill;
					if (this.bufferedCount == 16)
					{
						this.Encryptor.f(buffer);
						byte[] hashOutput = new byte[buffer.Length];
						Authenticator.TransformBlock(buffer, 0, buffer.Length, hashOutput, 0);
						Output.Write(buffer, 0, 16);
						this.bufferedCount = 0;
					}
					offset += fill;
					length -= fill;
				}
				if (length > 0)
				{
					// Largest multiple of 16 not above length; for example 37 gives 32, and the
					// remainder of 5 is buffered below.
					int whole = length - length % 16;
					if (whole > 0)
					{
						byte[] block = StringHelper.i(data, offset, whole);
						this.Encryptor.f(block);
						// Authenticator sees each block after Encryptor.f has run on it, so it
						// covers the bytes that go to Output.
						Authenticator.TransformBlock(block, 0, block.Length, block, 0);
						Output.Write(block, 0, block.Length);
					}
					ArrayUtil.Copy(data, offset + whole, buffer, 0, length % 16);
					this.bufferedCount = length % 16;
				}
			}
			catch (System.Exception error)
			{
				throw new System.IO.IOException(CryptoWrapException.GetMessage(error));
			}
		}
		public void WriteByte(int value) {
			byte[] single = new byte[1];
			single[0] = (byte) value;
			Write(single, 0, 1);
		}
		public ZipWriteStream GetOutputStream() {
			// Writes the trailer on the first call only, so the returned stream already holds the
			// full entry body; later calls just return Output.
			if (!finished)
			{
				WriteTrailer();
			}
			return Output;
		}
		private void WriteTrailer() {
			try
			{
				if (this.bufferedCount > 0)
				{
					// The whole 16-byte buffer goes through Encryptor.f, but only the first
					// bufferedCount bytes are fed to Authenticator and written.
					this.Encryptor.f(buffer);
					Authenticator.TransformBlock(buffer, 0, this.bufferedCount, buffer, 0);
					Output.Write(buffer, 0, this.bufferedCount);
				}
				// This empty final call closes Authenticator before its result is read on the next
				// line.
				Authenticator.TransformFinalBlock(CryptoConstants.byt, 0, 0);
				byte[] code = CryptoApi.Lo(Authenticator);
				// Only the first 10 bytes of the result go out, and BytesWritten grows by the same
				// 10.
				Output.Write(code, 0, 10);
				BytesWritten += 10;
				// Set last, so an exception in the steps above leaves the stream unfinished.
				finished      = true;
			}
			catch (System.Exception error)
			{
				throw new System.IO.IOException(CryptoWrapException.GetMessage(error));
			}
		}
		public void Finish() {
			// Unlike GetOutputStream, a second call throws instead of returning quietly.
			if (!finished)
			{
				WriteTrailer();
			}
			else
			{
				throw new System.IO.IOException("Zip AES output was already finished.");
			}
		}
		public void Flush() {
			Output.Flush();
		}
		public void SetEntryName(string name) {
			// These entry-management members throw IOException and SupportsSeeking reports false,
			// so callers can only write forward.
			throw new System.IO.IOException("Not supported.");
		}
		public bool ContainsEntry(string name) {
			throw new System.IO.IOException("Not supported.");
		}
		public void Truncate() {
			throw new System.IO.IOException("Not supported.");
		}
		public bool SupportsSeeking() {
			return false;
		}
	}
}

/*
 * Computes a plain or keyed (HMAC) digest over a byte array, a named file or a caller-supplied
 * stream, reporting progress to an optional listener. SetAlgorithm picks the engine through
 * CreateAlgorithm, which also sets the state field. ComputeHash opens the input with PrepareInput,
 * reads it in 256 KiB chunks through ProcessBuffer and AdvanceProgress, and finishes with an empty
 * final block before closing the input. The state field lets the same object hash again without a
 * new SetAlgorithm, and GetResult returns the digest raw or in text form according to
 * encodeOutput, which Reset turns on.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace ODataProvider
{


    internal sealed class HashProcessor : MimeContext
    {
        /// <summary>
        /// Reset selects SHA-256 (id 2) and turns on encoded output. objFile becomes the listener
        /// only when it implements IProgressListener; otherwise progress and errors go nowhere.
        /// </summary>
        public HashProcessor(object objFile, object obj)
            : base(obj)
        {
            if (objFile is IProgressListener)
            {
                ProgressListener = (IProgressListener)objFile;
            }
            Reset();
            sha3Version = 1;
        }

        public void SetInputData(byte[] amt)
        {
            DataBuffer.Y(amt);
        }

        /// <summary>
        /// PrepareInput uses this name in preference to SetInputData's bytes whenever
        /// InputBuffer.b() is above zero, and ignores both while InputSource is set.
        /// </summary>
        public void SetInputFile(string str)
        {
            InputBuffer.O(str);
        }

        // Get the output. Output is either a hex value, or raw binary.
        public byte[] GetResult()
        {

            // Compare output length with the hash size
            var b = output.b() != (GetHashSize() / 8);
            ByteBuffer ioM = default(ByteBuffer);
            byte[] result1;
            // No conversion happens when raw output is wanted and output.b() equals GetHashSize()
            // / 8 (32 when GetHashSize() is 256). Otherwise the bytes are first copied into ioM,
            // because output is refilled from them.
            var flag = !encodeOutput && !b;
            if (!flag)
            {
                ioM = new ByteBuffer();
                ioM.d(output.m(), output.b());
                // Output of digest size with encoding on gets encoded; output of another size with
                // encoding off gets decoded. Encoding on with a non-digest size returns output as
                // it stands.
                flag = encodeOutput && !b;
                if (flag)
                {
                    output.X();
                    CryptoHelpers.EncodeIntoBuffer(ioM.m(), ioM.b(), output);
                }
                else if (!encodeOutput && b)
                {
                    output.X();
                    CryptoHelpers.SetDecodedBytes(ioM.l(), output);
                }
            }
            result1 = output.m();
            return result1;
        }

        /// <summary>
        /// An id that CreateAlgorithm does not know throws DirectoryException 101, with algorithm
        /// already set to that id.
        /// </summary>
        public void SetAlgorithm(int type)
        {
            algorithm = type;
            CreateAlgorithm();

        }

        public void SetKey(byte[] amt)
        {
            key.W(amt);
        }

        /// <summary>
        /// Sets encodeOutput, which GetResult reads to choose raw or encoded output; nothing else
        /// is reset.
        /// </summary>
        public void SetResetRequired(bool flag)
        {
            encodeOutput = flag;
        }

        public int GetHashSize()
        {
            int size;
            // States 0 and 4 belong to the plain engine and states 1 to 3 to the keyed one, so the
            // size follows whichever engine CreateAlgorithm last chose.
            bool flag1 = state != 0 && state != 4;
            if (flag1)
            {
                size = CryptoFactory.GetHashLength(hmacEngine);
            }
            else
            {
                size = CryptoFactory.GetHashLength(HashEngine);
            }
            return size;
        }

        /// <summary>
        /// The loop stops at the first read yielding zero or less, and the empty final block
        /// afterwards produces the digest. Only IOException is translated here, and CloseInput runs
        /// even when a read or the digest fails.
        /// </summary>
        public void ComputeHash()
        {
            // 256 KiB read buffer, reused for every read.
            var array = new byte[262144];
            int num = 0;
            output.X();
            PrepareInput();

            try
            {
                for (;;)
                {
                    num = InputSource.MJ(array);
                    if (num > 0)
                    {
                        // CopyRange passes only the bytes actually read, so a short last read does
                        // not hash stale bytes left from the previous chunk.
                        ProcessBuffer(ByteUtils.CopyRange(array, 0, num), false);
                        AdvanceProgress(num);
                    }

                    var flag1 = num <= 0;
                    if (flag1)
                    {
                        break;
                    }
                }

                ProcessBuffer(MimeContext.EmptyBytes, true);
            }
            catch (IOException ex)
            {
                throw new DirectoryException(104, "An I/O exception has occurred: " + DirectoryException.P(ex));
            }
            finally
            {
                CloseInput();
            }

        }

        /// <summary>
        /// States: 0 plain ready, 1 keyed awaiting its key, 2 keyed in progress, 3 keyed finished,
        /// 4 plain finished. A finished engine is reinitialised to 0 or 1 before use, state 1
        /// receives the key and moves to 2, and a final call stores the digest in output and moves
        /// to 4 or 3. Non-final calls hash amt without storing anything in output.
        /// </summary>
        public byte[] ProcessBuffer(byte[] amt, bool special)
        {
            var size = amt.Length;
            output.X();
            try
            {
                var flag1 = state == 4;
                if (flag1)
                {
                    HashEngine.Initialize();
                    state = 0;
                }
                else
                {
                    var flag2 = state == 3;
                    if (flag2)
                    {
                        hmacEngine.Initialize();
                        state = 1;
                    }
                }

            }
            catch (CryptographicException innerException)
            {
                throw new DirectoryException(innerException);
            }
            var flag3 = state == 1;
            if (flag3)
            {
                try
                {
                    // The key is read once per keyed run, before its first block, so a SetKey made
                    // mid-run applies only after the next final block returns the engine to state
                    // 1.
                    CryptoFactory.SetKey(hmacEngine, key.m());
                }
                catch (CryptographicException innerException2)
                {
                    throw new DirectoryException(innerException2);
                }
                state = 2;
            }
            else
            {
                var flag4 = state == 0;
                if (flag4)
                {
                    // Ids 17 to 20 are the SHA-3 engines; sha3Version is passed on every state-0
                    // call, so a changed SHA3Version option applies from the next block.
                    var flag5 = algorithm > 20 || algorithm < 17;
                    if (!flag5)
                    {
                        ((ISha3Configurable)HashEngine).r(sha3Version);
                    }
                }
            }

            var flag6 = special;
            if (flag6)
            {
                try
                {
                    var flag7 = state == 2;
                    if (flag7)
                    {
                        hmacEngine.TransformFinalBlock(amt, 0, size);
                        output.W(CryptoFactory.GetHash(hmacEngine));
                        state = 3;
                    }
                    else
                    {
                        HashEngine.TransformFinalBlock(amt, 0, size);
                        output.W(CryptoFactory.GetHash(HashEngine));
                        state = 4;
                    }
                }
                catch (Exception plofex)
                {
                    throw new DirectoryException(0, DirectoryException.P(plofex));
                }
            }
            else
            {
                try
                {
                    var flag8 = state == 2;
                    if (flag8)
                    {
                        // A fresh scratch array serves as the output buffer, so amt is never
                        // written.
                        hmacEngine.TransformBlock(amt, 0, size, new byte[size], 0);
                    }
                    else
                    {
                        HashEngine.TransformBlock(amt, 0, size, new byte[size], 0);
                    }
                }
                catch (Exception plofex2)
                {
                    throw new DirectoryException(0, DirectoryException.P(plofex2));
                }
            }

            return output.m();
        }

        /// <summary>
        /// Each named option returns its value as text when jma.m() is true, and otherwise stores
        /// the value from jma.c() or jma.s() and returns an empty string. HashSize can only be
        /// read; a store of it falls through to the base class.
        /// </summary>
        protected internal override string GetOption(IParameterSource jma)
        {
            var flag1 = jma.r("HashSize") && jma.m();
            if (flag1)
            {
                return GetHashSize() + "";
            }
            if (jma.r("SHA3Version"))
            {
                if (jma.m())
                {
                    return sha3Version + "";
                }
                sha3Version = jma.c();
            }
            else if (jma.r("CloseInputStreamAfterProcessing"))
            {
                if (jma.m())
                {
                    return closeInputStream + "";
                }
                closeInputStream = jma.s();
            }
            else if (jma.r("UseFIPSCompliantAPI"))
            {
                if (jma.m())
                {
                    return base.GetOption(jma);
                }
                // The engine is rebuilt only when the value differs from MimeContext.dxd, and only
                // after base.GetOption has run. An unchanged value leaves the current engine and
                // its state alone.
                var flag5 = MimeContext.dxd != jma.s();
                if (flag5)
                {
                    base.GetOption(jma);
                    CreateAlgorithm();
                }
            }
            else
            {
                return base.GetOption(jma);
            }
            return "";
        }

        /// <summary>
        /// Restores SHA-256 (id 2), no key, no input, encoded output and state 0; engine errors
        /// here become DirectoryException 101. The input is closed only if the last PrepareInput
        /// marked it for closing.
        /// </summary>
        protected internal void Reset()
        {
            algorithm = 2;
            try
            {
                CreateAlgorithm();
                if (HashEngine != null)
                {
                    HashEngine.Initialize();
                }
                if (hmacEngine != null)
                {
                    hmacEngine.Initialize();
                }
            }
            catch (CryptographicException)
            {
                throw new DirectoryException(101, "Initialization error");
            }
            key.X();
            DataBuffer.yp();
            InputBuffer.X();
            output.X();
            CloseInput();
            totalLength = 0L;
            processedLength = 0L;
            state = 0;
            encodeOutput = true;
        }

        /// <summary>
        /// Each call replaces only one of the two engine fields, and the other keeps its earlier
        /// instance. State 0 is set for plain digests and 1 for keyed ones, which still need the
        /// key on the first ProcessBuffer. Every id from 0 to 22 maps to one engine; any other id,
        /// or a CryptographicException from CryptoFactory, throws DirectoryException 101.
        /// </summary>
        protected internal void CreateAlgorithm()
        {
            try
            {
                switch (algorithm)
                {
                case 0:
                    HashEngine = CryptoFactory.CreateHash("sha1");
                    state = 0;
                    break;
                case 1:
                    HashEngine = CryptoFactory.CreateHash("sha224");
                    state = 0;
                    break;
                case 2:
                    HashEngine = CryptoFactory.CreateHash("sha256");
                    state = 0;
                    break;
                case 3:
                    HashEngine = CryptoFactory.CreateHash("sha384");
                    state = 0;
                    break;
                case 4:
                    HashEngine = CryptoFactory.CreateHash("sha512");
                    state = 0;
                    break;
                case 21:
                    HashEngine = CryptoFactory.CreateHash("SHA512/224");
                    state = 0;
                    break;
                case 22:
                    HashEngine = CryptoFactory.CreateHash("SHA512/256");
                    state = 0;
                    break;
                case 5:
                    HashEngine = CryptoFactory.CreateHash("md2");
                    state = 0;
                    break;
                case 6:
                    HashEngine = CryptoFactory.CreateHash("md4");
                    state = 0;
                    break;
                case 7:
                    HashEngine = CryptoFactory.CreateHash("md5");
                    state = 0;
                    break;
                case 8:
                    HashEngine = CryptoFactory.CreateHash("ripemd160");
                    state = 0;
                    break;
                case 9:
                    HashEngine = CryptoFactory.CreateHash("md5sha1");
                    state = 0;
                    break;
                case 10:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacmd5");
                    state = 1;
                    break;
                case 16:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacripemd160");
                    state = 1;
                    break;
                case 11:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacsha1");
                    state = 1;
                    break;
                case 12:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacsha224");
                    state = 1;
                    break;
                case 13:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacsha256");
                    state = 1;
                    break;
                case 14:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacsha384");
                    state = 1;
                    break;
                case 15:
                    hmacEngine = CryptoFactory.CreateKeyedHash("hmacsha512");
                    state = 1;
                    break;
                case 17:
                    HashEngine = CryptoFactory.CreateHash("sha3_224");
                    state = 0;
                    break;
                case 18:
                    HashEngine = CryptoFactory.CreateHash("sha3_256");
                    state = 0;
                    break;
                case 19:
                    HashEngine = CryptoFactory.CreateHash("sha3_384");
                    state = 0;
                    break;
                case 20:
                    HashEngine = CryptoFactory.CreateHash("sha3_512");
                    state = 0;
                    break;
                default:
                    state = 0;
                    throw new DirectoryException(101, "Unsupported algorithm");
                }
            }
            catch (CryptographicException)
            {
                throw new DirectoryException(101, "Unsupported algorithm");
            }

        }

        private void PrepareInput()
        {
            // An input created here is always closed by CloseInput; one the caller put in
            // InputSource is closed only when CloseInputStreamAfterProcessing allows it.
            totalLength = (processedLength = 0L);
            closeInput = false;
            bool flag1 = false;
            var flag2 = InputSource == null;
            if (flag2)
            {
                closeInput = true;
                var flag3 = InputBuffer.b() > 0;
                if (flag3)
                {
                    flag1 = true;
                    try
                    {
                        InputSource = new FileReadStream(InputBuffer.l());
                    }
                    catch (FileNotFoundException ex)
                    {
                        throw new DirectoryException(305, "An I/O exception has occurred: " + DirectoryException.P(ex));
                    }
                }
                else
                {
                    InputSource = new ByteArrayStream(DataBuffer.yB());
                }
            }
            else
            {
                closeInput = closeInputStream;
            }

            // totalLength comes from CryptoHelpers.GetFileLength for a file and from
            // InputSource.MU() otherwise. An IOException sets it to -1, which turns off the
            // percentage in AdvanceProgress.
            try
            {
                var flag4 = flag1;
                if (flag4)
                {
                    totalLength = CryptoHelpers.GetFileLength(InputBuffer.l());
                }
                else
                {
                    totalLength = InputSource.MU();
                }
            }
            catch (IOException)
            {
                totalLength = -1L;
            }

        }

        private void CloseInput()
        {
            try
            {
                var flag1 = closeInput && InputSource != null;
                if (flag1)
                {
                    InputSource.ME();
                    // With InputSource null again, the next PrepareInput builds a new input from
                    // InputBuffer or DataBuffer.
                    InputSource = null;
                }
            }
            catch (IOException)
            {
                throw new DirectoryException(304, "Error writing data.");
            }

        }

        public void AdvanceProgress(long num)
        {
            // Counts of zero or less are ignored. The percentage is processedLength * 100 /
            // totalLength in integer arithmetic, capped at 100, or -1 when totalLength is not
            // above zero. With a total of 1,000,000 and 262,144 bytes read, 26214400 / 1000000
            // gives 26.
            if (num <= 0L)
            {
                return;
            }
            processedLength += num;
            var num2 = -1;
            var flag1 = totalLength > 0L;
            if (flag1)
            {
                // The multiply is done in long, so large inputs do not overflow before the
                // division.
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
        /// Errors and progress reach the listener only when the constructor received an
        /// IProgressListener.
        /// </summary>
        public override void ReportError(int num, string str)
        {
            var flag1 = ProgressListener != null;
            if (flag1)
            {
                ProgressListener.HC(num, str);
            }
        }

        public void NotifyProgress(long num, int num2)
        {
            var flag1 = ProgressListener != null;
            if (flag1)
            {
                ProgressListener.HI(num, num2);
            }
        }

        private ByteBuffer output = new ByteBuffer();
        private int algorithm;
        protected internal HashAlgorithm HashEngine;
        private KeyedHashAlgorithm hmacEngine;
        /// <summary>
        /// Applies only to streams the caller supplied through InputSource.
        /// </summary>
        private bool closeInputStream = true;
        private bool closeInput = false;
        protected internal IProgressListener ProgressListener = null;
        protected internal ByteStream InputSource = null;
        protected internal ByteBuffer InputBuffer = new ByteBuffer();
        protected internal MemoryBuffer DataBuffer = new MemoryBuffer();
        private ByteBuffer key = new ByteBuffer();
        /// <summary>
        /// Values 0–4 as listed at ProcessBuffer.
        /// </summary>
        private int state;
        /// <summary>
        /// -1 when the input length could not be read.
        /// </summary>
        private long totalLength;
        private long processedLength;
        private bool encodeOutput;
        /// <summary>
        /// Passed to SHA-3 engines (ids 17–20) in ProcessBuffer; the constructor sets it to 1.
        /// </summary>
        private int sha3Version;
    }
}

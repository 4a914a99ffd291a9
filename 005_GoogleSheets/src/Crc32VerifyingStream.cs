/*
 * Checks a CRC-32 at the end of a stream and throws ChecksumException with code 127 on a mismatch.
 * VerifyChecksum reads an 8-byte trailer (HeaderSize) and compares its first four bytes with
 * i.bl(). Finish compares r with i.bl() instead, optionally finishes the object in x, and then
 * marks itself done.
 */
namespace GoogleSheets
{
    internal sealed partial class Crc32VerifyingStream : ChecksumStreamBase
    {
        protected internal override void VerifyChecksum()
        {
            // The trailer is HeaderSize bytes long, which the static constructor sets to 8. Only
            // bytes 0 to 3 decide the check.
            byte[] trailer = this.O(Crc32VerifyingStream.HeaderSize);
            // Masking with 4294967295 keeps only the low 32 bits, so the value compares as
            // unsigned against bl().
            long value = Crc32VerifyingStream.E(trailer, 0, 4) & 4294967295L;
            long value2 = Crc32VerifyingStream.E(trailer, 4, 4) & 4294967295L;
            bool flag = value != this.i.bl();
            if (flag)
            {
                throw new ChecksumException(127, "The CRC-32 checksum is incorrect.");
            }
        }

        public override void Finish()
        {
            // V makes Finish run its work once. It is set only after the checks pass, so a call
            // that throws leaves V false, and a later call checks again.
            bool flag = this.V;
            if (!flag)
            {
                bool flag2 = this.r != 0;
                if (flag2)
                {
                    bool flag3 = this.i != null;
                    if (flag3)
                    {
                        // The (uint) cast reads r as unsigned, so for example r = -1 compares as
                        // 4294967295. A zero r or a null i skips the check.
                        bool flag4 = (long)(uint)this.r != this.i.bl();
                        if (flag4)
                        {
                            throw new ChecksumException(127, "The CRC checksum is incorrect.");
                        }
                    }
                }
                bool finishInner = this.cvc;
                if (finishInner)
                {
                    this.x.Finish();
                }
                // x.Finish() runs only when cvc is set. The stream is marked finished in either
                // case.
                this.V = true;
            }
        }

        static Crc32VerifyingStream()
        {
            // Size of the trailer read by VerifyChecksum.
            HeaderSize = 8;
        }
    }
}

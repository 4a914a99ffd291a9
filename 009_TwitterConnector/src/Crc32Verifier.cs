/*
 * Verifies decompressed data by CRC-32: VerifyChecksum compares the trailer's first four bytes
 * with the running Crc, and VerifyAndFinish checks ExpectedChecksum before finishing output once.
 */
namespace Twitter.Connector
{
  internal sealed class Crc32Verifier : ChecksumInflaterStream
  {
    static Crc32Verifier()
    {
      TrailerLength = 8;
    }

    protected internal override void VerifyChecksum()
    {
      byte[] b = this.ReadTrailer(TrailerLength);
      // Masking keeps the low 32 bits as a non-negative long, so it matches the unsigned CRC
      // value.
      long num = this.ReadLittleEndian(b, 0, 4) & uint.MaxValue;
			long size = this.ReadLittleEndian(b, 4, 4) & uint.MaxValue;
      if (num != Crc.CurrentValue())
        throw new ErrorFormatter(127, "The CRC-32 checksum is incorrect.");
    }

    public override void VerifyAndFinish()
    {
      // Setting Finished at the end makes repeated calls return without checking again.
      if (Finished)
        return;
      // A zero ExpectedChecksum or a null Crc skips this check.
      if (this.ExpectedChecksum != 0 && Crc != null && (uint) this.ExpectedChecksum != Crc.CurrentValue())
        throw new ErrorFormatter(127, "The CRC checksum is incorrect.");
      if (FinishOutput)
        Output.Finish();
      Finished = true;
    }
  }
}

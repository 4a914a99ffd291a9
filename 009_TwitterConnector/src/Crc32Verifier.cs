namespace Twitter.Connector
{
  internal sealed class Crc32Verifier : ChecksumInflaterStream
  {
    static Crc32Verifier()
    {
      // The trailer is 8 bytes: 4 for the checksum, then 4 for the size.
      j = 8;
    }

    protected internal override void VerifyChecksum()
    {
      byte[] b = this.Y(j);
      // Masking keeps the 4-byte value non-negative so it compares as an unsigned 32-bit checksum.
      long num = this.r(b, 0, 4) & (long) uint.MaxValue;
			long size = this.r(b, 4, 4) & (long) uint.MaxValue;
      if (num != e.Fe())
        throw new ErrorFormatter(127, "The CRC-32 checksum is incorrect.");
    }

    public override void VerifyAndFinish()
    {
      // Setting B at the end makes repeated calls return without checking again.
      if (B)
        return;
      // A stored checksum of 0 or no computed checksum skips the comparison.
      if (this.G != 0 && e != null && (long) (uint) this.G != e.Fe())
        throw new ErrorFormatter(127, "The CRC checksum is incorrect.");
      if (ctu)
        c.WH();
      B = true;
    }
  }
}

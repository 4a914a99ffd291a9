/*
 * Forwards entry-writing calls to the object held in F, adding one step of its own in WriteRecord.
 * If the field a holds a nonzero value, that value is first handed to r and i, written to F as an
 * Int64 and followed by F.B(), and only then is the new record header written. Finish completes
 * the ArchiveSaver base before finishing F.
 */
namespace GoogleSheets
{
    internal sealed class ChainedWriter : ArchiveSaver, EntryWriter
    {
        public void SetFirstFlag(bool value)
        {
            this.F.SetFirstFlag(value);
        }
        public void SetSecondFlag(bool value)
        {
            this.F.SetSecondFlag(value);
        }

        public override void Finish()
        {
            // The base part finishes before F, so anything the base still writes on finishing
            // reaches F before F itself is finished.
            base.Finish();
            this.F.Finish();
        }

        public void WriteRecord(EntryHeader header)
        {
            // A nonzero a is a pending value that is emitted once, ahead of the next header; zero
            // means nothing is pending.
            bool flag = this.a != 0L;
            if (flag)
            {
                this.r.B(this.a);
                this.i.O(this.a);
                this.F.WriteInt64(this.a);
                this.F.B();
                // Clearing a here stops the same value from being written again before the
                // following record.
                this.a = 0L;
            }
            this.F.WriteRecord(header);
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            this.F.Write(buffer, offset, count);
        }
        public void WriteInt32(int value)
        {
            this.F.WriteInt32(value);
        }
        public void WriteCount(int value)
        {
            this.F.WriteCount(value);
        }
        public void Flush()
        {
            this.F.Flush();
        }
        public void Close()
        {
            this.F.Close();
        }

        public void WriteText(string value)
        {
            this.F.WriteText(value);
        }
        public void WriteInt64(long value)
        {
            this.F.WriteInt64(value);
        }
    }
}

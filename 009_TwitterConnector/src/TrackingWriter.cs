namespace Twitter.Connector
{
  internal sealed class TrackingWriter : ArchiveWriterBase, IArchiveWriter
  {
		public void SetBufferingEnabled(bool c)
    {
			this.Output.SetBuffered(c);
    }

		public void SetStreamingEnabled(bool c)
    {
			this.Output.SetForwardOnly(c);
    }

    public override void CompleteWriting()
    {
      // The base writer completes before the inner writer Output does.
      base.CompleteWriting();
			this.Output.Finish();
    }

		public void AddEntry(ArchiveEntry c)
    {
      // A pending offset in PendingOffset is written once before the next entry, then cleared so it is not
      // written again.
      if (this.PendingOffset != 0L)
      {
        ArchiveOffsetCheck.Check(this.PendingOffset);
        this.Offsets.Add(this.PendingOffset);
				this.Output.SetOffset(this.PendingOffset);
				this.Output.Start();
        this.PendingOffset = 0L;
      }
			this.Output.StartEntry(c);
    }

    public void WriteBytes(byte[] bytes, int offset, int length)
    {
			this.Output.Write(bytes, offset, length);
    }

		public void WriteLength(int x)
    {
			this.Output.WriteLength(x);
    }

		public void SetLevel(int i)
    {
			this.Output.SetLevel(i);
    }

		public void Reset()
    {
			this.Output.EndEntry();
    }

		public void Close()
    {
			this.Output.Close();
    }

		public void SetName(string s)
    {
			this.Output.SetComment(s);
    }

		public void WriteOffset(long l)
    {
			this.Output.SetOffset(l);
    }
  }
}

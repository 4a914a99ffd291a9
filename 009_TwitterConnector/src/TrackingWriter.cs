namespace Twitter.Connector
{
  internal sealed class TrackingWriter : ArchiveWriterBase, IArchiveWriter
  {
		public void SetBufferingEnabled(bool c)
    {
			this.f.ue(c);
    }

		public void SetStreamingEnabled(bool c)
    {
			this.f.uP(c);
    }

    public override void CompleteWriting()
    {
      // The base writer completes before the inner writer f does.
      base.CompleteWriting();
			this.f.WH();
    }

		public void AddEntry(ArchiveEntry c)
    {
      // A pending offset in l is written once before the next entry, then cleared so it is not
      // written again.
      if (this.l != 0L)
      {
        ArchiveOffsetCheck.G(this.l);
        this.q.l(this.l);
				this.f.uW(this.l);
				this.f.q();
        this.l = 0L;
      }
			this.f.uD(c);
    }

    public void WriteBytes(byte[] bytes, int offset, int length)
    {
			this.f.II(bytes, offset, length);
    }

		public void WriteLength(int x)
    {
			this.f.WA(x);
    }

		public void SetLevel(int i)
    {
			this.f.uy(i);
    }

		public void Reset()
    {
			this.f.vg();
    }

		public void Close()
    {
			this.f.vH();
    }

		public void SetName(string s)
    {
			this.f.uj(s);
    }

		public void WriteOffset(long l)
    {
			this.f.uW(l);
    }
  }
}

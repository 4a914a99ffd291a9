namespace GoogleCalendarProvider
{
	internal partial class BufferWriter
	{
		private static void AddSample(BufferWriter.SampleBuffer buffer, int first, int second, BufferWriter.SampleSink sink)
		{
			BufferWriter.Sample sample = new BufferWriter.Sample();
			buffer.i++;
			// The counter advances before the check, so when it reaches 100 Jv receives the full
			// buffer and this sample goes into the first slot of the new one.
			bool full = buffer.i >= 100;
			if (full)
			{
				BufferWriter.Jv(buffer, sink);
				buffer.i++;
			}
			buffer.w[buffer.i] = sample;
			sample.x = first;
			sample.o = second;
			sample.G = sink;
		}
	}
}

namespace GoogleCalendarProvider
{
	/// <summary>
	/// The rest of BufferWriter that AddSample uses: a buffer of up to 100 samples (i is the index of
	/// the last one written, w the samples), a sample (two values x and o and the sink G it goes to),
	/// and Jv, which hands the full buffer to the sink and starts it again.
	/// </summary>
	internal partial class BufferWriter
	{
		internal sealed class Sample
		{
			internal int x;
			internal int o;
			internal SampleSink G;
		}

		internal sealed class SampleBuffer
		{
			internal int i = -1;
			internal Sample[] w = new Sample[100];
		}

		/// <summary>Takes the samples of a full buffer.</summary>
		internal interface SampleSink
		{
			void Write(Sample[] samples, int count);
		}

		private static void Jv(BufferWriter.SampleBuffer buffer, BufferWriter.SampleSink sink)
		{
			int count = System.Math.Min(buffer.i, buffer.w.Length);
			sink.Write(buffer.w, count);
			buffer.w = new Sample[buffer.w.Length];
			buffer.i = -1;
		}
	}
}

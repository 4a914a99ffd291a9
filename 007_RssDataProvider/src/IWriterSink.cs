/*
 * Declares five void writes: a positioned byte chunk, value and row writes with flag arrays, and
 * WriteNulls and Pad taking counts.
 */
namespace RssDataProvider
{
	internal interface IWriterSink {
		void WriteChunk(byte[] data, string name, long position, int length);
		void WriteMany(string[] values, bool[] flags);
		void WriteRow(string name, int index, int length, string value, bool[] flags);
		void WriteNulls(int count, bool[] flags);
		void Pad(int count);
	}
}

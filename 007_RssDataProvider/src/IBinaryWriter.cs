/*
 * Declares seven write operations that take ids, names, lengths, text, byte arrays or flag arrays,
 * plus a parameterless Flush; none returns a value.
 */
namespace RssDataProvider
{
	internal interface IBinaryWriter {
		void WriteInt(int id, string text);
		void WriteField(string name, int length, string value);
		void WriteBytes(byte[] data, bool flag);
		void WriteText(int id, string text);
		void WriteHeader(int id, string text);
		void Flush();
		void WriteBlock(byte[] data, string name, string type, string encoding, bool[] flags);
		void WriteLine(string text);
	}
}

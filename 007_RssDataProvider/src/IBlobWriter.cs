/*
 * Declares two void writes: a named byte block with descriptors and flags, and a named text.
 */
namespace RssDataProvider
{
	internal interface IBlobWriter {
		void WriteBlobData(string name, byte[] data, string type, string encoding, string charset, bool[] flags);
		void WriteReference(string name, string text);
	}
}

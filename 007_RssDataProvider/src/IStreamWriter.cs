/*
 * Extends IBlobWriter with six void writes, each keyed first by a name. Alongside the name they
 * take an index, length, value, byte array or flag array.
 */
namespace RssDataProvider
{
	internal interface IStreamWriter : IBlobWriter {
		void WriteIndexed(string name, int index, string value);
		void WriteFlags(string name, int length, bool[] flags);
		void WriteBlob(string name, byte[] data, bool flag);
		void WriteTagged(string name, int length, string value);
		void WriteAliased(string name, int length, string value);
		void WriteName(string name);
	}
}

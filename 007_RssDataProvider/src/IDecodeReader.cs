/*
 * Declares a bool-returning method that yields bytes, offset, length and Encoding through out
 * parameters.
 */
using System.Text;

namespace RssDataProvider
{
	internal interface IDecodeReader {
		bool TryDecode(int index, out byte[] data, out int offset, out int length, out Encoding encoding);
	}
}

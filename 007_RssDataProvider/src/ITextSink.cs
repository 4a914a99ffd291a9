/*
 * Declares a single void Emit method that takes one string.
 */
namespace RssDataProvider
{
	internal interface ITextSink {
		void Emit(string text);
	}
}

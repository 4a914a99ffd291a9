/*
 * Declares Trace for a message string and a parameterless Dump, both void.
 */
namespace RssDataProvider
{
	internal interface ILogSink {
		void Trace(string message);
		void Dump();
	}
}

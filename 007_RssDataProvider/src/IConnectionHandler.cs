/*
 * Declares LogMessage, Attach and Resolve; only Resolve returns a value, an IResponse.
 */
namespace RssDataProvider
{
	internal interface IConnectionHandler {
		void LogMessage(string message);
		void Attach(IRequestContext context, bool flag);
		IResponse Resolve(IRequestContext context);
	}
}

/*
 * Declares Visit for a request context, Accept for a row handler, and Describe.
 */
namespace RssDataProvider
{
	internal interface IRowVisitor {
		void Visit(IRequestContext context);
		void Accept(IRowHandler handler);
		string Describe();
	}
}

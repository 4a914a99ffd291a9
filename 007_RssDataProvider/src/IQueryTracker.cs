/*
 * Extends IQueryHost with Enlist, Bind and Release calls over request contexts.
 */
namespace RssDataProvider
{
	internal interface IQueryTracker : IQueryHost {
		void Enlist(IRequestContext context);
		void Bind(IRequestContext context, FtpException error);
		void Release(IRequestContext context);
	}
}

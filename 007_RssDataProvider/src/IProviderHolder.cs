/*
 * Declares one parameterless getter that returns an IProvider.
 */
namespace RssDataProvider
{
	internal interface IProviderHolder {
		IProvider GetProvider();
	}
}

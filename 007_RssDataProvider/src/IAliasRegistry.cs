/*
 * Declares one Register method that takes a name string.
 */
namespace RssDataProvider
{
	internal interface IAliasRegistry {
		void Register(string name);
	}
}

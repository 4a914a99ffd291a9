/*
 * Declares one parameterless method that returns an int count.
 */
namespace RssDataProvider
{
	internal interface ICounter {
		int GetCount();
	}
}

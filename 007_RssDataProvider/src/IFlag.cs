/*
 * Declares one parameterless method that returns a bool.
 */
namespace RssDataProvider
{
	internal interface IFlag {
		bool IsSet();
	}
}

/*
 * Lists string keys and returns a string value for a given key.
 */
namespace RssDataProvider
{
	internal interface IValueLookup {
		ItemList<string> ListKeys();
		string LookupValue(string key);
	}
}

/*
 * Declares an option map, a key list, two string-producing methods and a parameterless Initialize.
 */
namespace RssDataProvider
{
	internal interface ISettingsReader {
		ColumnMap<string, string> GetOptions();
		ItemList<string> GetKeys();
		string GetText(bool flag);
		string Format(string text, bool flag);
		void Initialize();
	}
}

/*
 * Declares Escape and Qualify over strings, plus getters for a name array and a default.
 */
namespace RssDataProvider
{
	internal interface IStringCodec {
		string Escape(string text);
		string Qualify(string name, string prefix);
		string[] GetNames();
		string GetDefault();
	}
}

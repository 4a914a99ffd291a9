/*
 * Declares validation and token replacement, plus three Substitute overloads that differ only in
 * their second argument: a key array, an IConnectionSettings2, or a single key. It also has a
 * Lookup and Store pair keyed by text.
 */
namespace RssDataProvider
{
	internal interface IStringExpander {
		void Validate(string text);
		void ReplaceTokens(string name, string token, string value);
		string Substitute(string name, string[] keys, string[] values);
		string Substitute(string name, IConnectionSettings2 settings, string[] values);
		string Substitute(string name, string key, string[] values);
		IConnectionSettings2 Lookup(string text);
		void Store(string text, IConnectionSettings2 settings);
	}
}

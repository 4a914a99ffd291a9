/*
 * Declares twelve callbacks a parser raises while reading markup: element starts and ends with
 * their namespace and qualified name, text and whitespace, comments, prefix mappings, processing
 * instructions, special sections, entity evaluation, meta text and errors.
 */
namespace ODataProvider
{
	/// <summary>Receives the events of XmlTextParser as it reads a document.</summary>
	internal interface ISessionHandler
	{
		void OnCharacters(string text);
		void OnComment(string text);
		void OnEndElement(string ns, string element, string qname, bool isEmpty);
		void OnEndPrefixMapping(string prefix);
		void OnError(int code, string description);
		void OnEvalEntity(string entity, string[] value);
		void OnIgnorableWhitespace(string text);
		void OnMeta(string text);
		void OnProcessingInstruction(string text);
		void OnSpecialSection(string sectionId, string text);
		void OnStartElement(string ns, string element, string qname, bool isEmpty);
		void OnStartPrefixMapping(string prefix, string uri);
	}
}

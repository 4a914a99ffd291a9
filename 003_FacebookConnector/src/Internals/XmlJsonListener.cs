/*
 * Each of the twelve IXmlParserListener callbacks is passed to an XmlJsonWriter method that takes
 * the same arguments in the same order. Because these are explicit implementations, they can be
 * called only through an IXmlParserListener reference, not on the class itself.
 */
namespace FacebookConnector
{
	/// <summary>The parser's events (IXmlParserListener) under the names the JSON writer gives them.</summary>
	internal partial class XmlJsonWriter
	{
		void IXmlParserListener.mi(string text) { WriteCharacters(text); }
		/// <summary>
		/// e and v take the same four arguments, so the compiler would not catch them being
		/// swapped. Here e goes to StartElement and v goes to EndElement.
		/// </summary>
		void IXmlParserListener.e(string namespaceUri, string name, string localName, bool isEmpty) { StartElement(namespaceUri, name, localName, isEmpty); }
		void IXmlParserListener.v(string namespaceUri, string name, string localName, bool isEmpty) { EndElement(namespaceUri, name, localName, isEmpty); }
		void IXmlParserListener.tR(string name, string text) { AppendAttributeValue(name, text); }
		void IXmlParserListener.mw(string text) { WriteComment(text); }
		void IXmlParserListener.te(int code, string text) { WriteEntityReference(code, text); }
		void IXmlParserListener.th(string name, string[] values) { WriteDocType(name, values); }
		void IXmlParserListener.ma(string text) { WriteProcessingInstruction(text); }
		void IXmlParserListener.mB(string text) { WriteNotation(text); }
		void IXmlParserListener.mD(string text) { WriteEvdeFen(text); }
		void IXmlParserListener.tJ(string name, string text) { WriteRawMarkup(name, text); }
		void IXmlParserListener.mf(string text) { WriteWhitespace(text); }
	}
}

/*
 * Each of the twelve IXmlParserListener callbacks is passed unchanged to an XmlFlattener method
 * with the same arguments. These are explicit implementations, so they can be reached only through
 * an IXmlParserListener reference.
 */
namespace FacebookConnector
{
	/// <summary>The parser's events (IXmlParserListener) under the names the flattener gives them.</summary>
	internal partial class XmlFlattener
	{
		void IXmlParserListener.mi(string text) { WriteText(text); }
		void IXmlParserListener.e(string namespaceUri, string name, string localName, bool isEmpty) { WriteStartElement(namespaceUri, name, localName, isEmpty); }
		void IXmlParserListener.v(string namespaceUri, string name, string localName, bool isEmpty) { WriteEndElement(namespaceUri, name, localName, isEmpty); }
		void IXmlParserListener.tR(string name, string text) { WriteRaw(name, text); }
		void IXmlParserListener.mw(string text) { OnComment(text); }
		/// <summary>
		/// The same slot reaches differently named handlers in the two classes: te goes to
		/// OnWhitespace here but to WriteEntityReference in XmlJsonWriter. Each class's mapping
		/// therefore has to be checked on its own.
		/// </summary>
		void IXmlParserListener.te(int code, string text) { OnWhitespace(code, text); }
		void IXmlParserListener.th(string name, string[] values) { OnEntityReference(name, values); }
		void IXmlParserListener.ma(string text) { OnProcessingInstruction(text); }
		void IXmlParserListener.mB(string text) { OnDocType(text); }
		void IXmlParserListener.mD(string text) { OnEvdeFen(text); }
		void IXmlParserListener.tJ(string name, string text) { OnEntityDeclaration(name, text); }
		void IXmlParserListener.mf(string text) { OnXmlDeclaration(text); }
	}
}

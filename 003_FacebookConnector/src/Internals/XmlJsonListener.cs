namespace FacebookConnector
{
	/// <summary>The parser's events (IDirectoryListener) under the names the JSON writer gives them.</summary>
	internal partial class XmlJsonWriter
	{
		void IDirectoryListener.mi(string text) { WriteCharacters(text); }
		void IDirectoryListener.e(string namespaceUri, string name, string localName, bool isEmpty) { StartElement(namespaceUri, name, localName, isEmpty); }
		void IDirectoryListener.v(string namespaceUri, string name, string localName, bool isEmpty) { EndElement(namespaceUri, name, localName, isEmpty); }
		void IDirectoryListener.tR(string name, string text) { AppendAttributeValue(name, text); }
		void IDirectoryListener.mw(string text) { WriteComment(text); }
		void IDirectoryListener.te(int code, string text) { WriteEntityReference(code, text); }
		void IDirectoryListener.th(string name, string[] values) { WriteDocType(name, values); }
		void IDirectoryListener.ma(string text) { WriteProcessingInstruction(text); }
		void IDirectoryListener.mB(string text) { WriteNotation(text); }
		void IDirectoryListener.mD(string text) { WriteEvdeFen(text); }
		void IDirectoryListener.tJ(string name, string text) { WriteRawMarkup(name, text); }
		void IDirectoryListener.mf(string text) { WriteWhitespace(text); }
	}
}

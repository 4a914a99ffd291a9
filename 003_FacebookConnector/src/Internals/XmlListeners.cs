namespace FacebookConnector
{
	/// <summary>The parser's events (IDirectoryListener) under the names the flattener gives them.</summary>
	internal partial class XmlFlattener
	{
		void IDirectoryListener.mi(string text) { WriteText(text); }
		void IDirectoryListener.e(string namespaceUri, string name, string localName, bool isEmpty) { WriteStartElement(namespaceUri, name, localName, isEmpty); }
		void IDirectoryListener.v(string namespaceUri, string name, string localName, bool isEmpty) { WriteEndElement(namespaceUri, name, localName, isEmpty); }
		void IDirectoryListener.tR(string name, string text) { WriteRaw(name, text); }
		void IDirectoryListener.mw(string text) { OnComment(text); }
		void IDirectoryListener.te(int code, string text) { OnWhitespace(code, text); }
		void IDirectoryListener.th(string name, string[] values) { OnEntityReference(name, values); }
		void IDirectoryListener.ma(string text) { OnProcessingInstruction(text); }
		void IDirectoryListener.mB(string text) { OnDocType(text); }
		void IDirectoryListener.mD(string text) { OnEvdeFen(text); }
		void IDirectoryListener.tJ(string name, string text) { OnEntityDeclaration(name, text); }
		void IDirectoryListener.mf(string text) { OnXmlDeclaration(text); }
	}
}

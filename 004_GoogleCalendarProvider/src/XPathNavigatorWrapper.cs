namespace GoogleCalendarProvider {
	/// <summary>
	/// Thin wrapper that casts the held object to NodeNavigator on every call; the held object must
	/// be one, or each method throws InvalidCastException.
	/// </summary>
	internal class XPathNavigatorWrapper {
		protected internal object Wrapped;
		private string[] names = null;

		private bool initialized = false;

		private string namespaceUri = "http://www.w3.org/XML/melmetro/namespace/";
		public static string PathSeparator = "/";

		protected internal XPathNavigatorWrapper()
		{
		}

		public virtual int GetCount()
		{
			int count = ((NodeNavigator) Wrapped).T();
			return count;
		}

		public virtual string GetName(int index)
		{
			string result = ((NodeNavigator) Wrapped).N(index);
			return result;
		}

		public virtual string GetPrefixAt(int index)
		{
			string result = ((NodeNavigator) Wrapped).r(index);
			return result;
		}

		public virtual string GetLocalNameAt(int index)
		{
			string result = ((NodeNavigator) Wrapped).J(index);
			return result;
		}

		public virtual string GetValue(int index)
		{
			string result = ((NodeNavigator) Wrapped).v(index);
			return result;
		}

		public virtual int GetSize()
		{
			int size = ((NodeNavigator) Wrapped).H();
			return size;
		}

		public virtual string GetRawValue(int index)
		{
			string result = ((NodeNavigator) Wrapped).sp(index);
			return result;
		}

		public virtual string GetTypedValue(int index)
		{
			string result = ((NodeNavigator) Wrapped).sT(index);
			return result;
		}

		public virtual string GetDisplay(int index)
		{
			string result = ((NodeNavigator) Wrapped).sI(index);
			return result;
		}

		public virtual string GetFormatted(int index)
		{
			string result = ((NodeNavigator) Wrapped).sf(index);
			return result;
		}

		public virtual string GetText()
		{
			string text = ((NodeNavigator) Wrapped).J();
			return text;
		}

		public virtual string GetNodeText()
		{
			string text = ((NodeNavigator) Wrapped).r();
			return text;
		}

		public virtual string GetRootName()
		{
			string name = ((NodeNavigator) Wrapped).a();
			return name;
		}

		public virtual string GetBaseUri()
		{
			string uri = ((NodeNavigator) Wrapped).N();
			return uri;
		}

		public virtual void SetNamespace(string value)
		{
			((NodeNavigator) Wrapped).sN(value);
		}

		public virtual bool Matches(string xpath)
		{
			// The navigator answers a "HasXPath=" query as text, which is read as a boolean
			// defaulting to false.
			bool result = ConnectionStringUtil.WF(((NodeNavigator) Wrapped).sJ("HasXPath=" + xpath), false);
			return result;
		}

		public virtual string GetDocumentName()
		{
			string name = ((NodeNavigator) Wrapped).e();
			return name;
		}

		public virtual string GetNamespaceName()
		{
			string name = ((NodeNavigator) Wrapped).U();
			return name;
		}

		public virtual string GetPath()
		{
			string path = ((NodeNavigator) Wrapped).To();
			return path;
		}

		public virtual string GetKeyAt(int index)
		{
			string result = ((NodeNavigator) Wrapped).T(index);
			return result;
		}

		public virtual int GetIndex()
		{
			int index = ((NodeNavigator) Wrapped).o();
			return index;
		}

		public virtual string GetTag(int index)
		{
			string result = ((NodeNavigator) Wrapped).I(index);
			return result;
		}
	}
}

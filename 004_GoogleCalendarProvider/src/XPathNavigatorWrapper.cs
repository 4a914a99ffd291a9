/*
 * Adapts the object in Wrapped by casting it to NodeNavigator on every call and forwarding to one
 * of its members, passing any index through unchanged; no value is cached here. Wrapped must hold
 * a NodeNavigator before any accessor runs: a null field ends in NullReferenceException and any
 * other type in InvalidCastException.
 */
namespace GoogleCalendarProvider {
	internal class XPathNavigatorWrapper {
		/// <summary>
		/// The protected constructor leaves this null, so a subclass or caller has to set it first.
		/// </summary>
		protected internal object Wrapped;
		private string[] names = null;

		private bool initialized = false;

		private string namespaceUri = "http://www.w3.org/XML/melmetro/namespace/";
		/// <summary>
		/// Public and not read-only, so any code can change the separator for every instance.
		/// </summary>
		public static string PathSeparator = "/";

		protected internal XPathNavigatorWrapper()
		{
		}

		public virtual int GetCount()
		{
			return ((NodeNavigator) Wrapped).T();
		}

		public virtual string GetName(int index)
		{
			return ((NodeNavigator) Wrapped).N(index);
		}

		public virtual string GetPrefixAt(int index)
		{
			return ((NodeNavigator) Wrapped).r(index);
		}

		public virtual string GetLocalNameAt(int index)
		{
			return ((NodeNavigator) Wrapped).J(index);
		}

		public virtual string GetValue(int index)
		{
			return ((NodeNavigator) Wrapped).v(index);
		}

		public virtual int GetSize()
		{
			return ((NodeNavigator) Wrapped).H();
		}

		public virtual string GetRawValue(int index)
		{
			return ((NodeNavigator) Wrapped).sp(index);
		}

		public virtual string GetTypedValue(int index)
		{
			return ((NodeNavigator) Wrapped).sT(index);
		}

		public virtual string GetDisplay(int index)
		{
			return ((NodeNavigator) Wrapped).sI(index);
		}

		public virtual string GetFormatted(int index)
		{
			return ((NodeNavigator) Wrapped).sf(index);
		}

		public virtual string GetText()
		{
			return ((NodeNavigator) Wrapped).J();
		}

		public virtual string GetNodeText()
		{
			return ((NodeNavigator) Wrapped).r();
		}

		public virtual string GetRootName()
		{
			return ((NodeNavigator) Wrapped).a();
		}

		public virtual string GetBaseUri()
		{
			return ((NodeNavigator) Wrapped).N();
		}

		public virtual void SetNamespace(string value)
		{
			((NodeNavigator) Wrapped).sN(value);
		}

		/// <summary>
		/// Wraps the expression as a "HasXPath=" request to sJ and reads the reply through
		/// ConnectionStringUtil.ParseBool, with false passed as the fallback argument.
		/// </summary>
		public virtual bool Matches(string xpath)
		{
			return ConnectionStringUtil.ParseBool(((NodeNavigator) Wrapped).sJ("HasXPath=" + xpath), false);
		}

		public virtual string GetDocumentName()
		{
			return ((NodeNavigator) Wrapped).e();
		}

		public virtual string GetNamespaceName()
		{
			return ((NodeNavigator) Wrapped).U();
		}

		public virtual string GetPath()
		{
			return ((NodeNavigator) Wrapped).To();
		}

		public virtual string GetKeyAt(int index)
		{
			return ((NodeNavigator) Wrapped).T(index);
		}

		public virtual int GetIndex()
		{
			return ((NodeNavigator) Wrapped).o();
		}

		public virtual string GetTag(int index)
		{
			return ((NodeNavigator) Wrapped).I(index);
		}
	}
}

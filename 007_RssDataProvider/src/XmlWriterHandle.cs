namespace RssDataProvider
{
	/// <summary>An XML writer that can be registered under a handle.</summary>
	internal class XmlWriterHandle : XmlWriterWrapper
	{
		public XmlWriterHandle()
		{
		}
	}

}

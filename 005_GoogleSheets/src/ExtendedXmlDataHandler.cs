/*
 * XmlDataHandler whose writer defaults to XmlStreamFlatten when none was assigned before
 * Initialize.
 */
namespace GoogleSheets
{
	internal class ExtendedXmlDataHandler : XmlDataHandler
	{
		public ExtendedXmlDataHandler()
		{
		}

		public override void Initialize(IRequestContext c)
		{
			if (base.writer == null)
			{
				writer = new XmlStreamFlatten(c);
			}

			base.Initialize(c);
		}
	}
}

/*
 * SimpleDataHandler variant that always uses a JsonStreamFlatten processor and, in PostInitialize,
 * passes it only the repeat elements.
 */
namespace GoogleSheets
{
	internal class ExtendedDataHandler : SimpleDataHandler
	{
		public ExtendedDataHandler(IRequestContext c)
			: base(c)
		{
		}

		public override void Initialize(IRequestContext c)
		{
			this.processor = new JsonStreamFlatten(c);
			base.Initialize(c);
		}

		public override void PostInitialize()
		{
			this.processor.F(this.RepeatElements);
		}
	}
}

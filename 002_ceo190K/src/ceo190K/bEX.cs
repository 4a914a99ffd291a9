namespace ceo190K
{
	internal partial class bEX
	{
		/// <summary>
		/// Static, so one table shared by every instance.
		/// </summary>
		private static INq<string, INq<string, string>> sectionsByName;

		private INq<string, string> entries = new INq<string, string>();

		/// <summary>
		/// Private so instances can only be created inside this type.
		/// </summary>
		private bEX()
		{
		}
	}
}

/*
 * Keeps a string-to-string table per instance, plus one static string-keyed map of such tables.
 */
namespace ceo190K
{
	internal partial class bEX
	{
		private static TypedHashtable<string, TypedHashtable<string, string>> sectionsByName;

		private TypedHashtable<string, string> entries = new TypedHashtable<string, string>();

		/// <summary>
		/// Private, so only code inside this partial class can create instances.
		/// </summary>
		private bEX()
		{
		}
	}
}

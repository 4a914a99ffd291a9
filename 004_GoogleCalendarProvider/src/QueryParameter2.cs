/*
 * Holds a separator defaulting to "=" and a value defaulting to empty.
 */
namespace GoogleCalendarProvider {
	internal class QueryParameter2 {
		private string separator = "=";
		private string value = "";

		internal QueryParameter2()
		{
		}
	}
}

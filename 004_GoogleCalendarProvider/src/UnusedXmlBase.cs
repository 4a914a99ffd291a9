/*
 * Declares an internal class containing nothing but an empty public constructor.
 */
namespace GoogleCalendarProvider {
	internal class UnusedXmlBase {
		public UnusedXmlBase()
		{
		}
	}
}

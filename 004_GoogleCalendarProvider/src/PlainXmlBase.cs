/*
 * Declares an internal class whose only member is an empty public constructor.
 */
namespace GoogleCalendarProvider {
	internal class PlainXmlBase {
		public PlainXmlBase()
		{
		}
	}
}

/*
 * Holds a private static ASCII Encoding instance in an otherwise empty class.
 */
using System.Text;

namespace GoogleCalendarProvider {
	internal class AsciiText {
		public AsciiText()
		{
		}

		private static readonly Encoding Ascii = Encoding.ASCII;
	}
}

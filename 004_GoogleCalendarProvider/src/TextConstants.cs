/*
 * Exposes the platform newline through a public static field that is not read-only.
 */
using System;

namespace GoogleCalendarProvider {
	internal class TextConstants {
		public static string NewLine = System.Environment.NewLine;
	}
}

/*
 * Keeps per-instance string preferences plus a static CountingMap of preference maps keyed by
 * string.
 */
namespace FacebookConnector
{
	internal partial class PreferenceStore
	{
		private static CountingMap<string, CountingMap<string, string>> allPreferences;

		private CountingMap<string, string> preferences = new CountingMap<string, string>();

		/// <summary>
		/// Private, so only code within this class creates instances.
		/// </summary>
		private PreferenceStore()
		{
		}
	}
}

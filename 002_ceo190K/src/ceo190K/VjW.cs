/*
 * Holds two public string fields, each starting as an empty string rather than null.
 */
namespace ceo190K {
	internal class VjW {
		public string y = "";
		public string a = "";
	}
}

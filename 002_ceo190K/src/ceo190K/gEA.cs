namespace ceo190K {
	/// <summary>
	/// Holder with three fields, each empty until assigned; no member is set on construction.
	/// </summary>
	internal sealed class gEA {

		public VzX g = null;
		
		public gEm j = null;

		public string R = "";
	}
}

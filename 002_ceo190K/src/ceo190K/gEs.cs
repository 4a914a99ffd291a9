namespace ceo190K {
	/// <summary>
	/// Groups string-keyed lookups and two lists, each created empty so callers can add without
	/// null checks.
	/// </summary>
	internal class gEs {

		public string I = "";

		public string C = "";

		public INq<string, VzX> B = new INq<string, VzX>();

		public INq<string, VzH> Y = new INq<string, VzH>();

		public INq<string, VzC> i = new INq<string, VzC>();

		public IOY<VzL> K = new IOY<VzL>();

		public INq<string, Vzm> dhg = new INq<string, Vzm>();

		public IOY<VzH> O = new IOY<VzH>();
	}
}

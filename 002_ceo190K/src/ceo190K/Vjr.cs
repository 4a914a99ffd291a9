namespace ceo190K {
	using EvdeFen.Sql;
	internal class Vjr : ODataOperationBase, IW {
		public void R(IKd context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.S();
		}
		public string c() {
			string info = "";
			return info;
		}
	}
}

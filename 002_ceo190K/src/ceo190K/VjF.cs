namespace ceo190K {
	using EvdeFen.Sql;
	internal class VjF : ODataOperationBase, IW {
		public void R(IKd context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.f(context.nU("url"));
		}
		public string c() {
			string info = "";
			return info;
		}
	}
}

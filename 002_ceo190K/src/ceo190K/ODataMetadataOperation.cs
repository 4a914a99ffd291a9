namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataMetadataOperation : ODataOperationBase, IOperation {
		public void R(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.L(true);
		}
		public EdmModel m() {
			EdmModel result = this.C != null ? this.C.gX() : null;
			return result;
		}
		public string c() {
			string info = "";
			return info;
		}
	}
}

namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataBatchOperation : ODataOperationBase, IOperation {
		public void R(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.S();
		}
		public string c() {
			return "";
		}
	}
}

namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataAddLinkOperation : ODataOperationBase, IOperation {
		public void R(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.f(context.nU("sourceid"), context.nU("destinationid"), context.nU("destinationentityset"));
		}
		public string c() {
			return "";
		}
	}
}

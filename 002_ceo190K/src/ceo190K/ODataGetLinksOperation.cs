namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataGetLinksOperation : ODataOperationBase, IOperation {
		public void R(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.B(context.nU("sourceid"), context.nU("destinationentityset"));
		}
		public string c() {
			return "";
		}
	}
}

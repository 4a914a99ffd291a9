namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataDeleteLinkOperation : ODataOperationBase, IOperation {
		public void R(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.m(context.nU("sourceid"), context.nU("destinationid"));
		}
		public string c() {
			return "";
		}
	}
}

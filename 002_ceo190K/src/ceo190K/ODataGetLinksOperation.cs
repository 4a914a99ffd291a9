namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataGetLinksOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.GetLinks(context.GetInput("sourceid"), context.GetInput("destinationentityset"));
		}
		public string Describe() {
			return "";
		}
	}
}

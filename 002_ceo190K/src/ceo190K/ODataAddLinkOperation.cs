namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataAddLinkOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.AddLink(context.GetInput("sourceid"), context.GetInput("destinationid"), context.GetInput("destinationentityset"));
		}
		public string Describe() {
			return "";
		}
	}
}

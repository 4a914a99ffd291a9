namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataDeleteLinkOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.DeleteLink(context.GetInput("sourceid"), context.GetInput("destinationid"));
		}
		public string Describe() {
			return "";
		}
	}
}

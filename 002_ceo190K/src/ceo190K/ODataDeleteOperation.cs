namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataDeleteOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.Delete(context.GetInput(""));
		}
		public string Describe() {
			return "";
		}
	}
}

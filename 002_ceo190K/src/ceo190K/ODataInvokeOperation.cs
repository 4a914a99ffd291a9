namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataInvokeOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.Invoke(context.GetInput("url"));
		}
		public string Describe() {
			return "";
		}
	}
}

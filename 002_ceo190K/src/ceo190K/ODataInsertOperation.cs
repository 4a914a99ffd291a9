namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataInsertOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.Insert(context.GetInput(""));
		}
		public string Describe() {
			return "";
		}
	}
}

namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataBatchOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.Batch();
		}
		public string Describe() {
			return "";
		}
	}
}

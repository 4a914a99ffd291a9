namespace ceo190K {
	using EvdeFen.Sql;
	internal class Vjq : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.LoadMetadata(true);
		}
		public string Describe() {
			return "";
		}
	}
}

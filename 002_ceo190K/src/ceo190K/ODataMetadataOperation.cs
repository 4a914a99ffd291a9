namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataMetadataOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.LoadMetadata(true);
		}
		public EdmModel m() {
			return this.C != null ? this.C.Metadata() : null;
		}
		public string Describe() {
			return "";
		}
	}
}

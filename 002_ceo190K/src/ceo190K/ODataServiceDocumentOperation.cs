namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataServiceDocumentOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.C = new ODataService(context);
			this.H(context);
			this.C.GetServiceDocument();
		}
		public string Describe() {
			return "";
		}
	}
}

/*
 * Creates an OData service from the context, applies version and format, then fetches the service
 * document.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataServiceDocumentOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.GetServiceDocument();
		}
		public string Describe() {
			return "";
		}
	}
}

/*
 * Run builds an ODataService from the context, applies version and format settings, then loads
 * metadata, which m returns (null before Run).
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataMetadataOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.LoadMetadata(true);
		}
		public EdmModel m() {
			return this.Service != null ? this.Service.Metadata() : null;
		}
		public string Describe() {
			return "";
		}
	}
}

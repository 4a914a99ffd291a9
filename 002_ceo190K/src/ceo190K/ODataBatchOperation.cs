/*
 * Calls Batch on a new ODataService built from the context, after ApplyVersionAndFormat runs; it
 * reads no inputs itself.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataBatchOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.Batch();
		}
		public string Describe() {
			return "";
		}
	}
}

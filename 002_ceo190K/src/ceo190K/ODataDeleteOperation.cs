/*
 * Passes the httpmethod input to Delete on a new ODataService built from the context, after
 * ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataDeleteOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.Delete(context.GetInput("httpmethod"));
		}
		public string Describe() {
			return "";
		}
	}
}

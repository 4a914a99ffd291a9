/*
 * Passes the httpmethod input to Insert on a new ODataService built from the context, after
 * ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataInsertOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.Insert(context.GetInput("httpmethod"));
		}
		public string Describe() {
			return "";
		}
	}
}

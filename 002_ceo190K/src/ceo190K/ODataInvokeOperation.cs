/*
 * Passes the url input to Invoke on a new ODataService built from the context, after
 * ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataInvokeOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.Invoke(context.GetInput("url"));
		}
		public string Describe() {
			return "";
		}
	}
}

/*
 * Passes the sourceid and destinationid inputs to DeleteLink on a new ODataService built from the
 * context, after ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataDeleteLinkOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.DeleteLink(context.GetInput("sourceid"), context.GetInput("destinationid"));
		}
		public string Describe() {
			return "";
		}
	}
}

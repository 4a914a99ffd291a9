/*
 * Passes the sourceid, destinationid and destinationentityset inputs to AddLink on a new
 * ODataService, after ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataAddLinkOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			// Every run builds a fresh service and replaces Service.
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.AddLink(context.GetInput("sourceid"), context.GetInput("destinationid"), context.GetInput("destinationentityset"));
		}
		public string Describe() {
			return "";
		}
	}
}

/*
 * Passes the sourceid and destinationentityset inputs to GetLinks on a new ODataService built from
 * the context, after ApplyVersionAndFormat runs.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataGetLinksOperation : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.GetLinks(context.GetInput("sourceid"), context.GetInput("destinationentityset"));
		}
		public string Describe() {
			return "";
		}
	}
}

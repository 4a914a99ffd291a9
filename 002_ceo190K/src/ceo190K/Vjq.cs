/*
 * Run creates an ODataService from the context, applies version and format settings, then loads
 * its metadata.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class Vjq : ODataOperationBase, IOperation {
		public void Run(OperationContext context) {
			this.Service = new ODataService(context);
			this.ApplyVersionAndFormat(context);
			this.Service.LoadMetadata(true);
		}
		public string Describe() {
			return "";
		}
	}
}

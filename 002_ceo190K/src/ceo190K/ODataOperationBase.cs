/*
 * Copies the optional "odataversion" and "format" inputs from the operation context onto the
 * shared Service, and leaves a setting unchanged when its input is null or empty.
 */
namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataOperationBase {
		protected internal ODataService Service;
		/// <summary>
		/// Service is used only when an input is non-empty, so with both inputs empty it may still
		/// be unset.
		/// </summary>
		protected internal void ApplyVersionAndFormat(OperationContext context) {
			bool check = AL.IsNullOrEmpty(context.GetInput("odataversion"));
			if (!check) {
				this.Service.SetODataVersion(context.GetInput("odataversion"));
			}

			check = AL.IsNullOrEmpty(context.GetInput("format"));
			if (!check) {
				this.Service.SetFormat(context.GetInput("format"));
			}
		}
	}
}

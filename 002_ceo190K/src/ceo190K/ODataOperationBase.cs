namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataOperationBase {
		protected internal ODataService C;
		protected internal void H(OperationContext context) {
			bool check = AL.IsNullOrEmpty(context.GetInput("odataversion"));
			if (!check) {
				this.C.SetODataVersion(context.GetInput("odataversion"));
			}

			check = AL.IsNullOrEmpty(context.GetInput("format"));
			if (!check) {
				this.C.SetFormat(context.GetInput("format"));
			}
		}
	}
}

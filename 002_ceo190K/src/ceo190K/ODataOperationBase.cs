namespace ceo190K {
	using EvdeFen.Sql;
	internal class ODataOperationBase {
		protected internal ODataService C;
		protected internal void H(OperationContext context) {
			bool check = AL.IsNullOrEmpty(context.nU("odataversion"));
			if (!check) {
				this.C.yf(context.nU("odataversion"));
			}

			check = AL.IsNullOrEmpty(context.nU("format"));
			if (!check) {
				this.C.yG(context.nU("format"));
			}
		}
	}
}

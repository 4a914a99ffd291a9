using EvdeFen.Sql;

namespace ceo190K {
	public abstract partial class ConnectionBase {
		/// <summary>
		/// The data access the engine runs this connection's statements through: the part's chain
		/// (ExchangeProviderConfig.m), with the enhanced-SQL layers when SupportEnhancedSQL is on.
		/// </summary>
		internal override IDataAccess GetDataAccess() {
			return DataConnection.DataAccessChain();
		}
	}
}

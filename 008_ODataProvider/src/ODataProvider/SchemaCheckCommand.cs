using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// ContinuousUpsertOperation
	/// </summary>
	internal sealed class SchemaCheckCommand : DataCommand
	{
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			// When azl.tS() is true, binding is skipped entirely and E keeps its previous value.
			if (azl.tS())
			{
				return;
			}
			Z();
			if (ER())
			{
				E = Jv();
			}
		}
		/// <summary>
		/// HandleSelectInUpdateOrDelete
		/// </summary>
		protected internal override bool Av()
		{
			// Never treats the statement as a SELECT-driven update or delete.
			return false;
		}
	}
}

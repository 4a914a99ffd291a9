using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// LastResultInformationOperation
	/// </summary>
	internal sealed class PassThroughCommand : CachedCommand
	{
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			// nothing
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			return ExecuteDefault();
		}
		/// <summary>
		/// ReadResultSetForLastResultInformationData
		/// </summary>
		protected internal override IResultSet TransformResult(IResultSet resultSet)
		{
			// The result set passes through unchanged.
			return resultSet;
		}
	}
}

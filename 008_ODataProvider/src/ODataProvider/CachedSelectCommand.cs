using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// SelectOperation
	/// </summary>
	internal sealed class CachedSelectCommand : StatementExecutor
	{
		private FormulaRegistry formulaRegistry;
		/// <summary>
		/// BindTable
		/// </summary>
		protected internal override void EM()
		{
			// Base binding must run before the registry is built, since it reads the bound parser
			// t.
			base.EM();
			formulaRegistry = new FormulaRegistry(azl);
			formulaRegistry.BuildFromParser(t, null);
			SqlQueryStatement select = t.GetSelect();
			MetadataVisitor visitor = new MetadataVisitor(azl, formulaRegistry, null, null, null, null);
			select.Accept(visitor);
		}
		/// <summary>
		/// GetResultSet
		/// </summary>
		protected internal override IResultSet EB()
		{
			MetadataStore store = azl.EE();
			// With no metadata store an empty result is returned instead of failing.
			if (store == null)
			{
				return new EmptyResult();
			}
			ValueList<BuilderState> rows = store.G();
			return new ResultSetAdapter(rows, t.GetStatement(), azl, this);
		}
	}
}

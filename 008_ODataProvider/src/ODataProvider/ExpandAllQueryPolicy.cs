/*
 * Builds the OData query only for tables reported with fewer than 4950 items, and switches the
 * expand option to ExpandAll when the table is a list or is named Lists.
 */
using EvdeFen.Sql;

namespace ODataProvider{
	internal class ExpandAllQueryPolicy : ODataQueryTranslator {

		private TableInfo tableInfo;

		public override void BuildQuery(SqlQueryStatement c)
		{
    // A missing itemcount reads as 0, so the query is still built; at 4950 or more the method
    // returns without building anything.
    if (!(StringHelper.ToInt(tableInfo.GetExtraInfo("other:itemcount"), 0) < 4950))
     {
      return;
     }
    if (StringHelper.ToBool(tableInfo.GetExtraInfo("other:islist"), false) || StringHelper.EqualsIgnoreCase("Lists", tableInfo.GetTableName()))
     {
      ExpandOption = "ExpandAll";
     }
    base.BuildQuery(c);
 }

		/// <summary>
		/// Must be called before BuildQuery, which reads tableInfo without a null check.
		/// </summary>
		public void SetTableInfo(TableInfo c)
		{
			tableInfo = c;
		}
	}
}

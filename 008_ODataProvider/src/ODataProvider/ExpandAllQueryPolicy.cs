using EvdeFen.Sql;

namespace ODataProvider{
	internal class ExpandAllQueryPolicy : ODataQueryTranslator {

		private TableInfo tableInfo;

		public override void BuildQuery(SqlQueryStatement c)
		{
    if (!(StringHelper.ss(tableInfo.GetExtraInfo("other:itemcount"), 0) < 4950))
     {
      return;
     }
    if (StringHelper.sh(tableInfo.GetExtraInfo("other:islist"), false) || StringHelper.sN("Lists", tableInfo.GetTableName()))
     {
      ExpandOption = "ExpandAll";
     }
    base.BuildQuery(c);
 }

		public void SetTableInfo(TableInfo c)
		{
			tableInfo = c;
		}
	}
}

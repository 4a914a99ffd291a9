/*
 * Copies values between columns linked by the other:mirror column setting. Initialize loads the
 * column set of the table named by transform:tableName. The first ProcessRow builds mirrorMap from
 * that row's name map and the input item. Every row, the first included, then has its matched
 * values copied through that map.
 */
using EvdeFen.Sql;

namespace GoogleSheets
{
	internal class MirrorRowProcessor : RowProcessor
	{
		private ObjectMap mirrorMap;
		private IRequestContext context;
		private bool mapped;
		private string tableName;

		public override void Initialize(IRequestContext a)
		{
			this.tableName = a.GetInput("transform:tableName");
			this.columns = SqlApiHelpers.GetColumnSet(a, this.tableName);
			this.context = a;
			this.mirrorMap = new ObjectMap();
			this.mapped = false;
		}

        private ColumnSet columns = new ColumnSet();

		public override void ProcessRow(Item a)
		{
			if (!mapped)
			{
				SqlApiHelpers.MapResultColumns(a.GetNameMap(), columns, context.GetInputItem(), mirrorMap, "other:mirror");
				mapped = true;
			}

			SqlApiHelpers.CopyMatchedValues(a.GetNameMap(), a.GetValues(), mirrorMap);
		}
	}
}

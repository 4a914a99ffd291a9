/*
 * Fills columns that are marked as inside an aggregate, using a response fragment stored in
 * another column of the same row. Initialize reads the table's column set and keeps one entry for
 * every column that has an other:isInsideAggregate value. ProcessRow passes each source column's
 * text to a detached ResultWriter with "/json" and copies the chosen field of the writer's first
 * item into the target column.
 */
namespace GoogleSheets
{
	internal class AggregateRowProcessor : RowProcessor
	{
		protected internal GrowableList<string[]> aggregateColumns = new GrowableList<string[]>();
		internal ResultWriter aggregate;

		public override void Initialize(IRequestContext a)
		{
			aggregate = new ResultWriter(new DetachedContextFactory().A());
			aggregate.dd(false);
			EvdeFen.Sql.ColumnInfo c;
			string[] expr;
			string str;
			string objType;
			EvdeFen.Sql.ColumnInfo[] oInfos = SqlApiHelpers.GetColumnSet(a, a.GetInput("TableName")).R();
			for (int nIndex = 0; nIndex < oInfos.Length; nIndex++)
			{
				c = oInfos[nIndex];
				if (!ErrorContext.fY(c.GetExtraInfo("other:isInsideAggregate")))
				{
					expr = ErrorContext.KY(c.GetExtraInfo("other:isInsideAggregate"), "_");
					str = expr[0];
					objType = expr[1];
					// Entry layout used by ProcessRow: [0] target column, [1] source column, [2]
					// field read from the parsed item; [1] and [2] are the first two elements
					// ErrorContext.KY returns for the marker value with "_".
					aggregateColumns.Add(new string[] { c.GetColumnName(), str, objType });
				}
			}
		}

		public override void ProcessRow(Item a)
		{
			for (int nIndex = 0; nIndex < aggregateColumns.m(); nIndex++)
			{
				string[] parent = aggregateColumns.K(nIndex);
				if (!ErrorContext.fY(a.GetEntry(parent[1])))
				{
					// Rows pass through the same ErrorContext.fY test on the source value; when it
					// does not pass, the target column is left as it was.
					aggregate.A(a.GetEntry(parent[1]), "/json");
					a.AddEntry(parent[0], aggregate.s().ItemAt(0).GetEntry(parent[2]));
				}
			}
		}

		public override bool HasRows()
		{
			// Reports no rows when no column carries the marker.
			bool a = aggregateColumns.m() != 0;
			return a;
		}
	}
}

/*
 * Collects the table's columns whose data type code is 7, 8 or 15. For each row, ProcessRow
 * replaces each such column's value with ErrorContext.aS(value, "%", "") whenever the
 * ErrorContext.fY test on the value does not pass.
 */
namespace GoogleSheets
{
	internal class NumericColumnProcessor : RowProcessor
	{
		private ExpressionList<string> textColumns = new ExpressionList<string>();

		public override void Initialize(IRequestContext a)
		{
			EvdeFen.Sql.ColumnInfo b;
			EvdeFen.Sql.ColumnInfo[] oInfos;
			int c;
			oInfos = SqlApiHelpers.ListColumnsForTable(a, a.GetInput("tablename"));
			for (int nIndex = 0; nIndex < oInfos.Length; nIndex++)
			{
				b = oInfos[nIndex];
				c = b.GetDataType();
				if (c == 7 || c == 8 || c == 15)
				{
					this.textColumns.Add(b.GetColumnName());
				}
			}
		}

		public override void ProcessRow(Item a)
		{
			foreach (string key in this.textColumns)
			{
				string value = a.GetEntry(key);
				if (!ErrorContext.fY(value))
				{
					a.AddEntry(key, ErrorContext.aS(value, "%", ""));
				}
			}
		}
	}
}

/*
 * Rewrites currency columns in each row. Initialize collects the names of the table's columns
 * whose iscurrency extra info converts to true, with false as the default. ProcessRow replaces the
 * value of each such column with the result of ConnectionHelpers.StripCurrencySymbols.
 */
namespace GoogleSheets
{
	/// <summary>
	/// Marks currency as DECIMAL which for some reason is not -- nice.
	/// </summary>
	internal class CurrencyColumnProcessor : RowProcessor
	{
		private ExpressionList<string> cols = new ExpressionList<string>();

		public override void Initialize(IRequestContext a)
		{
			EvdeFen.Sql.ColumnInfo[] oInfos;
			oInfos = SqlApiHelpers.ListColumnsForTable(a, a.GetInput("tablename"));
			for (int nIndex = 0; nIndex < oInfos.Length; nIndex++)
			{
				EvdeFen.Sql.ColumnInfo z = oInfos[nIndex];
				if (ErrorContext.ToBool(z.GetExtraInfo("iscurrency"), false))
				{
					this.cols.Add(z.GetColumnName());
				}
			}
		}

		public override void ProcessRow(Item a)
		{
			foreach (string key in this.cols)
			{
				string value = a.GetEntry(key);
				if (!ErrorContext.fY(value))
				{
					a.AddEntry(key, ConnectionHelpers.StripCurrencySymbols(a.GetEntry(key)));
				}
			}
		}
	}
}

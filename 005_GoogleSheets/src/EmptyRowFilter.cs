/*
 * Tracks whether the latest row had no named entries and reports that through HasRows and
 * HasFooter. The base constructor gets true twice, so HasHeader is true, and ProcessRow does
 * nothing.
 */
namespace GoogleSheets
{
    /// <summary>
    /// Blocks empty results. 
    /// </summary>
    internal class EmptyRowFilter : RowProcessor
	{
		protected internal bool hasEmptyRows;
		protected internal bool showEmptyRows;

		public EmptyRowFilter()
			: base(true, true)
		{
		}

		public override void Initialize(IRequestContext a)
		{
			this.showEmptyRows = ErrorContext.ToBool(a.GetInput("showemptyrows"), false);
		}

		public override void OnRow(Item a)
		{
			// Overwritten on every row, so only the most recent row counts.
			this.hasEmptyRows = a.GetNames().Length == 0;
		}

		public override void ProcessRow(Item a)
		{
		}

		public override bool HasRows()
		{
			// True only when that row was empty and showemptyrows is off, which is its default.
			bool a = this.hasEmptyRows && !this.showEmptyRows;
			return a;
		}

		public override bool HasFooter()
		{
			bool result = HasRows();
			return result;
		}
	}
}

/*
 * Collects parsed values into rows and hands them to the request context's output item in batches.
 * The first row ended through EndRow becomes the header: each value is passed to columnMap.p with
 * its column position, and that map is set on the output item once. Later rows queue in
 * pendingRows, and whenever pendingRows.m() equals batchSize, FlushRows writes each queued row
 * with SetValues and PushOutput.
 */
using System;

namespace GoogleSheets
{
	internal class BatchRowWriter : ICsvSink
	{
		private void FlushRows()
		{
			checked
			{
				int num = 0;
				while (num < this.pendingRows.m())
				{
					this.context.GetOutputItem().SetValues(this.pendingRows.K(num));
					this.context.PushOutput();
					num++;
				}
				this.pendingRows = new GrowableList<GrowableList<object>>();
			}
		}

		public void AddValue(string value)
		{
			if (this.headerRead)
			{
				// Header values are always stored unchanged, so mode only shapes data values; a
				// mode matching none of the three constants adds nothing to the row.
				if (this.mode == BatchRowWriter.ModeRaw)
				{
					this.currentRow.Add(value);
					return;
				}
				if (this.mode == BatchRowWriter.ModeQuoted)
				{
					this.currentRow.Add(ErrorContext.al(ErrorContext.KY(value, this.separator)));
					return;
				}
				if (this.mode == BatchRowWriter.ModeReplaced)
				{
					// Every occurrence of separator becomes a comma, so with separator ; the value
					// a;b is stored as a,b.
					this.currentRow.Add(value.Replace(this.separator, ","));
					return;
				}
			}
			else
			{
				this.currentRow.Add(value);
			}
		}

		public void EndRow()
		{
			checked
			{
				try
				{
					if (!this.headerRead)
					{
						this.columnMap = new ObjectMap();
						int num = 0;
						while (num < this.currentRow.m())
						{
							this.columnMap.p(this.currentRow.K(num), num);
							num++;
						}
						this.context.GetOutputItem().SetIndexed(true);
						this.context.GetOutputItem().SetNameMap(this.columnMap);
						this.headerRead = true;
					}
					else if (this.currentRow.m() > 0 || this.keepEmptyRows)
					{
						this.pendingRows.Add(this.currentRow);
						if (this.pendingRows.m() == this.batchSize)
						{
							this.FlushRows();
						}
					}
					// A new list is started rather than the old one cleared, because a data row's
					// list now sits in pendingRows and clearing it would empty the queued row.
					this.currentRow = new GrowableList<object>();
				}
				catch (Exception ex)
				{
					// A failure is stored rather than thrown, and the current row is then
					// replaced.
					this.error = new ApiException("CSVHandler", ErrorContext.ar(ex));
					this.currentRow = new GrowableList<object>();
				}
			}
		}

		private IRequestContext context;

		private Exception error;

		private GrowableList<object> currentRow;

		private GrowableList<GrowableList<object>> pendingRows;

		private ObjectMap columnMap;

		private string separator;

		private int mode;

		private int batchSize;

		public static int ModeRaw = 0;

		public static int ModeQuoted = 1;

		public static int ModeReplaced = 2;

		private bool keepEmptyRows;

		private bool headerRead;
	}
}

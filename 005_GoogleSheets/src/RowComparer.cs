/*
 * Orders Item rows by their "ColumnName" entry using string.CompareTo, and GetKey supplies that
 * same entry as each row's key.
 */
using System;

namespace GoogleSheets
{
	internal class RowComparer : KeyedComparerBase<Item>
	{
		public override int Compare(Item left, Item right)
		{
			string[] columns;
			int compareTmp;
			string leftValue;
			string rightValue;
			int result;
			// If either row is null, the rows compare as equal.
			if (left != null && right != null)
			{
				columns = new string[] { "ColumnName" };
				compareTmp = 0;
				try
				{
					int index = 0;
					while (index < columns.Length)
					{
						leftValue = left.GetEntry(columns[index]);
						rightValue = right.GetEntry(columns[index]);
						compareTmp = leftValue.CompareTo(rightValue);
						if (compareTmp != 0)
						{
							break;
						}
						index++;
					}
				}
				catch (ApiException)
				{
				}
				// If GetEntry throws ApiException, the exception is swallowed and the last
				// comparison result is kept, which is 0 when the first lookup fails.
				result = compareTmp;
			}
			else
			{
				result = 0;
			}
			return result;
		}
		protected internal override string GetKey(Item row)
		{
			try
			{
				return row.GetEntry("ColumnName");
			}
			catch (ApiException)
			{
				// A row whose entry cannot be read gets the key "".
				return "";
			}
		}
	}
}

/*
 * Walks a flat string array as 12-slot records, stopping on each record whose slot 8 holds "true",
 * or on every record when includeAll is set. FieldN methods then read slots by offset from the
 * current record start.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace FacebookConnector
{
	internal partial class ConnectionPropertySet : IEnumerator
	{
		private int nextPosition;
		private string[] values => items;
		private bool includeAll => finished;
		object IEnumerator.Current
		{
			get
			{
				// The current record is read through Field1 to Field11 instead.
				throw new NotSupportedException();
			}
		}

		public bool MoveNext()
		{
			bool result;
			if (FindNext())
			{
				// When no match is found, position keeps the last match.
				position = nextPosition;
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}

		public void Reset()
		{
			// Setting -12 makes the next scan start at index 0, the first record.
			position = -12;
		}

		public string Field1()
		{
			return values[position + 1];
		}

		public string Field2()
		{
			return values[position + 2];
		}

		public string Field3()
		{
			return values[position + 3];
		}

		public string Field4()
		{
			return values[position + 4];
		}

		public string Field5()
		{
			return values[position + 5];
		}

		public string Field6()
		{
			return values[position + 6];
		}

		public string Field7()
		{
			return values[position + 7];
		}

		public string Field8()
		{
			return values[position + 8];
		}

		public string Field9()
		{
			return values[position + 9];
		}

		public string Field10()
		{
			return values[position + 10];
		}

		public string Field11()
		{
			return values[position + 11];
		}

		private bool FindNext()
		{
			bool result = false;
			if (values != null)
			{
				// For example, from position 12 the scan tries 24, then 36, until it passes the
				// array length.
				for (int num = 12; ; num += 12)
				{
					int num2 = position + num;
					if (num2 >= values.Length)
					{
						break;
					}
					if (includeAll || "true".Equals(values[num2 + 8]))
					{
						nextPosition = num2;
						result = true;
						break;
					}
				}
			}
			return result;
		}

	}
}

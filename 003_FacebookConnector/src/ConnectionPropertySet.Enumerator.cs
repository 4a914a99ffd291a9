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
				throw new NotSupportedException();
			}
		}

		public bool MoveNext()
		{
			bool result;
			bool flag = !FindNext();
			if (!flag)
			{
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
			position = -12;
		}

		public string Field1()
		{
			string result;
			result = values[position + 1];
			return result;
		}

		public string Field2()
		{
			string result;
			result = values[position + 2];
			return result;
		}

		public string Field3()
		{
			string result;
			result = values[position + 3];
			return result;
		}

		public string Field4()
		{
			string result;
			result = values[position + 4];
			return result;
		}

		public string Field5()
		{
			string result;
			result = values[position + 5];
			return result;
		}

		public string Field6()
		{
			string result;
			result = values[position + 6];
			return result;
		}

		public string Field7()
		{
			string result;
			result = values[position + 7];
			return result;
		}

		public string Field8()
		{
			string result;
			result = values[position + 8];
			return result;
		}

		public string Field9()
		{
			string result;
			result = values[position + 9];
			return result;
		}

		public string Field10()
		{
			string result;
			result = values[position + 10];
			return result;
		}

		public string Field11()
		{
			string result;
			result = values[position + 11];
			return result;
		}

		private bool FindNext()
		{
			bool result = false;
			bool flag = values == null;
			if (!flag)
			{
				for (int num = 12; ; num += 12)
				{
					int num2 = position + num;
					bool flag2 = num2 >= values.Length;
					if (flag2)
					{
						break;
					}
					bool flag3 = includeAll;
					bool flag4 = flag3 || "true".Equals(values[num2 + 8]);
					if (flag4)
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

using System;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>An error of the older operation classes, with its code and message.</summary>
	internal class DateException : ConnectorException
	{
		public DateException(string code, string message) : base(code, message)
		{
		}

		/// <summary>The code (L) and the message (k).</summary>
		public string L() { return GetCode(); }
		public string k() { return Message; }
	}

	/// <summary>The list the older operation, cache and replication classes keep their rows, columns and names in.</summary>
	internal class ColumnList<T> : List<T>
	{
		public ColumnList()
		{
		}

		public ColumnList(int capacity) : base(capacity)
		{
		}
	}
}

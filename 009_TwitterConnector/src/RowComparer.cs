/*
 * Orders ExecutionContext2 rows by their ColumnName value using string comparison, and
 * ReadColumnName reads the same value, giving an empty string when GetValue throws
 * ConnectorException.
 */
using System;
using System.Data.SqlClient;
using System.Data.Common;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Security.Cryptography;
using System.Drawing.Printing;
using System.Drawing.Design;

namespace Twitter.Connector
{
  internal class RowComparer : ColumnNameComparer<ExecutionContext2>
  {
		public override int Compare(ExecutionContext2 a, ExecutionContext2 c)
    {
      string[] e;
      int num1;
      // If either argument is null, the two rows compare as equal.
      if (a != null && c != null)
      {
				string[] strArray = new string[1]; 
				strArray[0] = "ColumnName";
				e = strArray;
				num1 = 0;
				try
				{
          // The key list holds only ColumnName, and the first non-zero comparison decides the
          // order.
          for (int index = 0; index < e.Length; ++index)
          {
						string str1 = a.GetValue(e[index]);
						string str2 = c.GetValue(e[index]);
						num1 = str1.CompareTo(str2);
						if (num1 != 0)
              break;
          }
        }
        catch (ConnectorException)
        {
        }
        // A ConnectorException from GetValue leaves num1 at 0, so the rows count as equal.
        return num1;
      }
      return 0;
    }

    protected internal override string ReadColumnName(ExecutionContext2 a)
    {
      try
      {
        return a.GetValue("ColumnName");
      }
      catch (ConnectorException)
      {
      }
      return "";
    }
  }
}

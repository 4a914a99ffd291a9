using System;
using System.Data;
using System.Globalization;
using System.Numerics;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>
	/// A decimal number of any size: an unscaled integer and a scale (value = unscaled x 10^-scale).
	/// It is the value of decimal columns read as CDataBigDecimal.
	/// </summary>
	public class BigDecimalValue
	{
		private readonly BigInteger unscaled;
		private readonly int scale;

		public BigDecimalValue(BigInteger unscaled, int scale)
		{
			this.unscaled = unscaled;
			this.scale = scale;
		}

		public BigDecimalValue(decimal value)
		{
			int[] bits = decimal.GetBits(value);
			scale = (bits[3] >> 16) & 0xFF;
			BigInteger magnitude = ((BigInteger)(uint)bits[2] << 64) | ((BigInteger)(uint)bits[1] << 32) | (uint)bits[0];
			unscaled = (bits[3] & int.MinValue) != 0 ? -magnitude : magnitude;
		}

		/// <summary>The scale.</summary>
		internal int b()
		{
			return scale;
		}

		/// <summary>The precision: the digits of the unscaled value.</summary>
		internal int j()
		{
			return BigInteger.Abs(unscaled).ToString(CultureInfo.InvariantCulture).Length;
		}

		/// <summary>Whether the value is not negative.</summary>
		internal bool q()
		{
			return unscaled.Sign >= 0;
		}

		/// <summary>The value as text.</summary>
		internal string O()
		{
			string digits = BigInteger.Abs(unscaled).ToString(CultureInfo.InvariantCulture);
			string sign = unscaled.Sign < 0 ? "-" : "";
			if (scale <= 0)
			{
				return sign + digits + new string('0', -scale);
			}
			if (digits.Length <= scale)
			{
				digits = new string('0', scale - digits.Length + 1) + digits;
			}
			return sign + digits.Substring(0, digits.Length - scale) + "." + digits.Substring(digits.Length - scale);
		}

		public override string ToString()
		{
			return O();
		}
	}

	/// <summary>The provider's configuration that comes with the licence: none is held.</summary>
	internal sealed class ProviderConfig
	{
	}

	/// <summary>
	/// The connection properties as rows (sys_connection_props): records of 11 strings (display
	/// name, description, type, values, default, category, required, value, session flag, sensitive
	/// flag, property name).
	/// </summary>
	internal sealed class ConnectionPropertyTable
	{
		internal static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };
		/// <summary>The column names a record is added under (b).</summary>
		internal static readonly string[] b = Columns;
		private readonly ItemList<ResultRow> rows = new ItemList<ResultRow>();

		public ConnectionPropertyTable(string[] records)
		{
			for (int i = 0; i + Columns.Length <= records.Length; i += Columns.Length)
			{
				string[] record = new string[Columns.Length];
				Array.Copy(records, i, record, 0, Columns.Length);
				F(record, Columns);
			}
		}

		/// <summary>The number of rows (x), the row at a place (k), the rows (I).</summary>
		public int x() { return rows.Count; }
		public ResultRow k(int index) { return rows[index]; }
		public ItemList<ResultRow> I() { return rows; }

		/// <summary>Adds a row of values under the names given, in order (F).</summary>
		public void F(string[] values, string[] names)
		{
			ResultRow row = RowFactory.CreateRow();
			for (int i = 0; i < names.Length && i < values.Length; i++)
			{
				row.Set(names[i], values[i]);
			}
			rows.Add(row);
		}

		/// <summary>Sorts the rows by property name (W); rows of one name keep their order.</summary>
		public void W()
		{
			ResultRow[] sorted = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.OrderBy(rows, r => r.GetValue("Name"), StringComparer.OrdinalIgnoreCase));
			rows.Clear();
			rows.AddRange(sorted);
		}
	}

	/// <summary>One column of a result as the column metadata visitor reads it: its type code (H), name (v) and formula (auh).</summary>
	internal sealed class ColumnDescriptor
	{
		public int H;
		public string v;
		public IFormula auh;
	}
}

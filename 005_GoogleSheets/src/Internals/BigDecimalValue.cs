/*
 * Wraps a decimal and derives its scale from the decimal's internal bits and its precision from
 * the integer digits plus that scale.
 */
using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>A decimal number with its scale and precision (behind CDataBigDecimal).</summary>
	internal class BigDecimalValue {
		private readonly decimal value;
		public BigDecimalValue(decimal value) { this.value = value; }
		/// <summary>
		/// The scale sits in bits 16 to 23 of the fourth GetBits element, so 12.50m gives 2.
		/// </summary>
		public int GetScale() { return (decimal.GetBits(value)[3] >> 16) & 0xFF; }
		/// <summary>
		/// Leading zeros are trimmed, so 0.05m counts no integer digits and gives 0 + 2 = 2, while
		/// 123.45m gives 3 + 2 = 5.
		/// </summary>
		public int GetPrecision() { return decimal.Truncate(Math.Abs(value)).ToString(CultureInfo.InvariantCulture).TrimStart('0').Length + GetScale(); }
		/// <summary>
		/// Zero counts as positive.
		/// </summary>
		public bool IsPositive() { return value >= 0; }
		public string ToDecimalString() { return value.ToString(CultureInfo.InvariantCulture); }
	}
}

/*
 * Exposes an internal big-decimal value through a read-only public wrapper that forwards scale,
 * precision, sign and decimal text.
 */
using GoogleSheets;

namespace System.Data.CData.GoogleSheets {
	public class CDataBigDecimal {
		private BigDecimalValue _bigDecimal;

		internal CDataBigDecimal(BigDecimalValue bigDecimal) {
			_bigDecimal = bigDecimal;
		}

		public int GetScale() {
			return _bigDecimal.GetScale();
		}
		public int GetPrecision() {
			return _bigDecimal.GetPrecision();
		}
		public bool IsPositive() {
			return _bigDecimal.IsPositive();
		}
		public override string ToString() {
			return _bigDecimal.ToDecimalString();
		}
	}
}

using System.Data.Common;

namespace System.Data.CData.Facebook {
  /// <summary>
  /// Represents a number of any size for high accuracy
  /// arithmetic.
  /// </summary>
  /// <remarks>
  /// note: value = unscaledValue x 10^-scale.
  /// </remarks>
  public class CDataBigDecimal {
    /// <summary>
    /// value = unscaledValue x 10^-scale, so an unscaled value of 12345 with scale 2 reads as
    /// 123.45.
    /// </summary>
    FacebookConnector.BigDecimalValue _bigDecimal;

    internal CDataBigDecimal(FacebookConnector.BigDecimalValue bigDecimal) {
      _bigDecimal = bigDecimal;
    }

    /// <summary>
    /// Gets the scale of this CDataBigDecimal. A zero or positive scale is
    /// the number of digits to the right of the decimal point. A negative
    /// scale is the unscaled value of the number, multiplied by ten to the
    /// power of the negation of the scale. For example, a scale of -3 means
    /// the unscaled value is multiplied by 1000.
    /// </summary>
    /// <returns>The scale.</returns>
    public int GetScale() {
      // A scale of -3 multiplies the unscaled value by 1000: 12 with scale -3 is 12000.
      return _bigDecimal.b();
    }

    /// <summary>
    /// Gets the precision of this CDataBigDecimal, which is the number of
    /// digits in the unscaled value.
    /// </summary>
    /// <returns>The precision.</returns>
    public int GetPrecision() {
      // Counts digits of the unscaled value only: 123.45 stored as 12345 scale 2 has precision 5.
      return _bigDecimal.j();
    }

    /// <summary>
    /// Gets whether this CDataBigDecimal is positive or negative.
    /// </summary>
    /// <returns>True if this CDataBigDecimal is positive, false it it is negative.</returns>
    public bool IsPositive() {
      // The comment above does not say what zero returns; that depends on q().
      return _bigDecimal.q();
    }

    public override string ToString() {
      return _bigDecimal.O();
    }
  }
}

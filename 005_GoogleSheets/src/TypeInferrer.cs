/*
 * Infers a column's type from its values one at a time. The constructor chooses which candidate
 * flags start true, and InferType only ever clears them, so the reported type narrows with each
 * value. A character scan rules out integer, long, double, currency and boolean, and digit-count
 * limits with TryParse finish the numeric checks. DetectDate runs only when no numeric, boolean or
 * currency candidate survives. GetTypeName reads the flags in a fixed priority, and GetMaxLength
 * turns the result and the longest value seen into a width.
 */
using System;
using System.Globalization;

namespace GoogleSheets {
  internal class TypeInferrer {
    private String name;

    private bool isBoolean = false;
    private bool isCurrency = false;
    private bool isDate = false;
    private bool isDateTime = false;
    private bool isDouble = false;
    private bool isInteger = false;
    private bool isLong = false;
    /// <summary>
    /// Stays true until the first value for which fY does not hold, and GetTypeName checks it
    /// before anything else.
    /// </summary>
    private bool isUnknown = true;
    private bool allowTrailingPercent = false;
    private bool trackLength = false;
    private int maxLength = -1;
    /// <summary>
    /// Set when date or datetime detection is on; DetectDate clears it after the first successful
    /// parse, so the comma check runs at most once per column.
    /// </summary>
    private bool checkLeadingText = false;
    
    private char decimalSeparator;
    private char groupSeparator;

    private char minusSign = '-';
    private char plusSign = '+';

    private char[] separators = new char[] { '/', '-', ':', ' ', '.'};
    private String cultureName = CultureInfo.InvariantCulture.ToString();

    private String[] formats = new String[] { };

    private char percentSign = '%';

    public TypeInferrer(String name)
      : this(name, false) {
    }

    public TypeInferrer(String name, bool trackLength)
      : this(name, true, true, true, true, true, true, true, trackLength) {
    }

    public TypeInferrer(String name, bool detectBoolean, bool detectCurrency, bool detectDate, bool detectDateTime, bool detectDouble, bool detectInteger, bool detectLong, bool trackLength) {
      this.name = name;

      isBoolean = detectBoolean;
      isCurrency = detectCurrency;
      isDate = detectDate;
      isDateTime = detectDateTime;
      isDouble = detectDouble;
      isInteger = detectInteger;
      isLong = detectLong;
      this.trackLength = trackLength;

      if (isDate || isDateTime)
        checkLeadingText = true;

      decimalSeparator = Convert.ToChar(CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator);
      groupSeparator = Convert.ToChar(CultureInfo.InvariantCulture.NumberFormat.NumberGroupSeparator);
    }

    public void SetAllowTrailing(bool allow) {
      allowTrailingPercent = allow;
}

    public void SetCulture(String culture) {

      if (ErrorContext.fY(culture)) {
        cultureName = CultureInfo.InvariantCulture.ToString();
      } else {
        cultureName = culture;
      }

      decimalSeparator = Convert.ToChar(CultureInfo.GetCultureInfo(cultureName).NumberFormat.NumberDecimalSeparator);
      groupSeparator = Convert.ToChar(CultureInfo.GetCultureInfo(cultureName).NumberFormat.NumberGroupSeparator);
    }

    public void SetFormats(String[] dateFormats) {
      formats = dateFormats;
}

    public String InferType(String value) {

      if (!ErrorContext.fY(value)) {

        if (trackLength && value.Length > maxLength)
          maxLength = value.Length;

        isUnknown = false;

        bool hasCurrencySymbol = false;
        bool hasDecimalPoint = false;
        bool hasDigit = false;
        bool hasMantissaDigits = false;
        bool hasExponent = false;
        bool hasExponentDigits = false;
        bool hasExponentSign = false;

        int spaceCount = 0;


        // A lone sign clears every candidate, so the column reports "string" from then on.
        if (value.Equals("+") || value.Equals("-")) {
          isInteger = false;
          isLong = false;
          isDouble = false;
          isBoolean = false;
          isCurrency = false;
          isDate = false;
          isDateTime = false;
          isUnknown = false;
        }

        // Once all numeric, currency and boolean candidates are gone the scan is skipped, and
        // later values only go through date detection.
        if (isInteger || isLong || isDouble || isBoolean || isCurrency) {

          for (int index = 0; index < value.Length; index++) {

            char ch = value[index];

            // The scan stops at the first letter that is not a valid exponent marker, after
            // clearing integer, long, double and currency.
            if ((ch >= 'A' && ch <= 'Z') || (ch >= 'a' && ch <= 'z')) {

              if (isBoolean) {

                if (ch == 't' || ch == 'T' || ch == 'f' || ch == 'F') {

                  // Boolean survives only when the value starts with t, T, f or F and is that
                  // single letter or true/false in any case; "tx" clears it.
                  if (value.Length <= 1 || StringHelper.EqualsIgnoreCase(value, "true") || StringHelper.EqualsIgnoreCase(value, "false")) {
                    // do nothing
                  } else {
                    isBoolean = false;
                  }
              
                } else {
                  isBoolean = false;
                }
              }

              // An E or e after a mantissa digit starts the exponent and also counts as the
              // decimal point, so "1.5e3" stays double while "1e3.5" does not.
              if ((ch == 'E' || ch == 'e') && hasMantissaDigits && !hasExponent) {
                hasExponent = true;
                hasDecimalPoint = true;
              } else {
                isInteger = false;
                isLong = false;
                isDouble = false;
                isCurrency = false;
                break;
              }

            } else {

              isBoolean = false;

              if (isCurrency || isInteger || isLong || isDouble) {

                if (ch >= '0' && ch <= '9') {

                  hasDigit = true;

                  if (!hasMantissaDigits && !hasExponent) {
                    hasMantissaDigits = true;
                  } else if (hasExponent && !hasExponentDigits) {
                    hasExponentDigits = true;
                  }

                } else {

                  // A second decimal separator clears double and currency, so "1.2.3" is no
                  // number.
                  if (ch == decimalSeparator) {

                    isInteger = false;
                    isLong = false;

                    if (hasDecimalPoint) {
                      isCurrency = false;
                      isDouble = false;
                    } else
                      hasDecimalPoint = true;

                  } else if (char.GetUnicodeCategory(ch) == UnicodeCategory.CurrencySymbol) {

                    // A Unicode currency symbol leaves only currency open; a second symbol clears
                    // it, and the space count restarts so "$ 12" remains currency.
                    isInteger = false;
                    isLong = false;
                    isDouble = false;

                    if (hasCurrencySymbol) {
                      isCurrency = false;
                    } else {
                      hasCurrencySymbol = true;
                      spaceCount = 0;
                    }

                  } else if ((ch == minusSign || ch == plusSign) && hasExponent && !hasExponentSign && !hasExponentDigits) {
                    // One + or - is accepted right after the exponent marker and before its
                    // digits, as in "2e-3".
                    hasExponentSign = true;

                  } else {
                    
                    // A sign is allowed only at index 0. Any other character clears integer and
                    // long, and a group separator keeps double and currency, so "1,234.5" stays
                    // double under the invariant culture. Currency also survives spaces and, with
                    // allowTrailingPercent, a final % that is not the first character, as in
                    // "12%".
                    if (!((ch == minusSign || ch == plusSign) && index <= 0)) {
                      isInteger = false;
                      isLong = false;

                      if (ch != groupSeparator) {
                      
                        isDouble = false;

                        if (ch == ' ') spaceCount++;
                        // After a currency symbol a second space clears currency; without a
                        // symbol, more than one space counted by the last character also clears
                        // it.
                        if (hasCurrencySymbol && spaceCount > 1) {
                          isCurrency = false;
                        } else {
                          if (ch != ' ' && (ch != percentSign || !allowTrailingPercent || index == 0 || index != value.Length - 1)) {
                            isCurrency = false;
                          }
                        }
                        if (!hasCurrencySymbol && spaceCount > 1 && index == value.Length - 1) {
                          isCurrency = false;
                        }
                      }
                    }
                  }
                }

                if (index > 11)
                  isInteger = false;
                else if (index > 20) {
                  isLong = false;
                } else if (index > 309) {
                  isDouble = false;
                }
              }
            }
          }
        }

        // An exponent marker without digits, as in "1.5e", rules out every numeric type and
        // currency.
        if ((isInteger || isLong || isDouble || isCurrency) && hasMantissaDigits && hasExponent) {
          if (!hasExponentDigits) {
            isInteger = false;
            isLong = false;
            isDouble = false;
            isCurrency = false;
          }
        }

        // A value with no digit, such as "$", cannot be integer, long, double or currency.
        if (!hasDigit) {
          isInteger = false;
          isDouble = false;
          isLong = false;
          isCurrency = false;
        }

        if (isInteger) {
          // Only a value of exactly 10 characters (11 with a leading minus) needs int.TryParse:
          // "2147483647" stays integer, "2147483648" fails and falls through to long, and anything
          // longer is not an integer.
          int maxDigits = (value[0] == minusSign) ? 11 : 10;
          if (value.Length == maxDigits) {
            int parsedInt;
            isInteger = int.TryParse(value, out parsedInt);
          } else if (value.Length > maxDigits) {
            isInteger = false;
          }
        }

        if (!isInteger) {

          if (isLong) {
            int maxLongDigits = (value[0] == minusSign) ? 20 : 19;
            if (value.Length == maxLongDigits) {
              long parsedLong;
              isLong = long.TryParse(value, out parsedLong);
            } else if (value.Length > maxLongDigits) {
              isLong = false;
            }
          }

          if (!isLong) {

            if (isDouble) {
              // Double is parsed only at 308 characters or more (309 with a leading minus);
              // shorter values that passed the scan stay double.
              int maxDoubleDigits = (value[0] == minusSign) ? 309 : 308;
              if (value.Length >= maxDoubleDigits) {
                double parsedDouble;
                isDouble = double.TryParse(value, out parsedDouble);
              }
            } else {

              // A surviving boolean or currency candidate clears both date flags, and a surviving
              // integer, long or double skips date detection entirely.
              if (isBoolean || isCurrency) {

                isDate = false;
                isDateTime = false;

              } else {

                if (isDate || isDateTime) {

                  DetectDate(value, formats);
                }
              }
            }
          }
        }
      }

      String type = this.GetTypeName();
      return type;
    }

    private void DetectDate(String value, String[] dateFormats) {

      // formatter is one static instance shared by every TypeInferrer, so this lock lets one
      // thread at a time use it.
      lock (formatter) {

        if (dateFormats.Length > 0) {

          // The first format for which formatter.q does not throw decides and returns; if every
          // format throws, control falls to the end and clears both date flags.
          foreach (String format in dateFormats) {
            try {
              NumberFormatter parsed = null;

              CultureInfo culture = !ErrorContext.fY(cultureName) ? CultureInfo.GetCultureInfo(cultureName) : CultureInfo.InvariantCulture;

              parsed = formatter.q(value, format, false, true, true, culture, true);

              if (checkLeadingText) {
                // When a comma appears after the first character and ErrorContext.ao holds for the
                // text before it, both date flags are cleared.
                if (value.IndexOf(',') > 0 && ErrorContext.ao(value.Substring(0, value.IndexOf(',')))) {
                  isDate = false;
                  isDateTime = false;
                }
                checkLeadingText = false;
              }

              // A nonzero fS, fX or fK rules out date but leaves datetime.
              if (parsed.fS() != 0 || parsed.fX() != 0 || parsed.fK() != 0) {
                isDate = false;
              }

              return;

            } catch (Exception ) {
            }
          }
        } else {

          CultureInfo culture = !ErrorContext.fY(cultureName) ? CultureInfo.GetCultureInfo(cultureName) : CultureInfo.InvariantCulture;
          DateTime parsedDate;

          // DateTime.TryParse with the column culture decides. A nonzero hour, minute or second
          // leaves only datetime, and a failed parse clears both.
          if (DateTime.TryParse(value, culture, DateTimeStyles.AssumeLocal, out parsedDate)) {

            if (parsedDate.Hour != 0 || parsedDate.Minute != 0 || parsedDate.Second != 0) {
              isDate = false;
            }

            if (checkLeadingText) {
              if (value.IndexOf(',') > 0 && ErrorContext.ao(value.Substring(0, value.IndexOf(',')))) {
                isDate = false;
                isDateTime = false;
              }
              checkLeadingText = false;
            }

            return;
          }

        }
      }

      isDate = false;
      isDateTime = false;
    }

    private static NumberFormatter formatter = new NumberFormatter();

    /// <summary>
    /// A column still open to several types reports the first in this order, so integer beats long
    /// and double, and any number beats date.
    /// </summary>
    public String GetTypeName() {

      if (isUnknown) {
        return "unknown";
      } else if (isInteger) {
        return "integer";
      } else if (isLong) {
        return "long";
      } else if (isDouble) {
        return "double";
      } else if (isCurrency) {
        return "currency";
      } else if (isBoolean) {
        return "boolean";
      } else if (isDate) {
        return "date";
      } else if (isDateTime) {
        return "datetime";
      }

      return "string";
}

    public void SetTypeFromName(String typeName) {
      isUnknown = false;
      isCurrency = false;

      isInteger = false;
      isLong = false;
      isDouble = false;
      isDate = false;
      isDateTime = false;
      isBoolean = false;

      String lowered = typeName.ToLower();

      // "string" matches through StringHelper.EqualsIgnoreCase, while the other names must match exactly. A name
      // that is not recognised gives "unknown".
      if (StringHelper.EqualsIgnoreCase(lowered, "string")) {
        // do nothing
      } else if (lowered.Equals("int") || lowered.Equals("integer") || lowered.Equals("int32")) {
        isInteger = true;
      } else if (lowered.Equals("long") || lowered.Equals("int64") || lowered.Equals("bigint")) {
        isLong = true;
      } else if (lowered.Equals("bool") || lowered.Equals("boolean")) {
        isBoolean = true;
      } else if (lowered.Equals("double")) {
        isDouble = true;
      } else if (lowered.Equals("datetime") || lowered.Equals("timestamp")) {
        isDateTime = true;
      } else if (lowered.Equals("date")) {
        isDate = true;
      } else if (lowered.Equals("currency")) {
        isCurrency = true;
      } else {
        isUnknown = true;
      }
    }

    public override int GetHashCode() {
      return base.GetHashCode();
    }

    public override Boolean Equals(Object other) {
      return (((TypeInferrer)other).GetName().Equals(name)) ? true : false;
    }

    public String GetName() {
        return name;
    }

    public int GetMaxLength() {

      // Numeric, currency and string use the larger of a fixed width and the longest tracked
      // value; boolean, date and datetime always return their fixed width.
      int length = -1;
      
      if (isInteger) {
        length = 11;
      } else if (isLong) {
        length = 20;
      } else if (isDouble) {
        length = 22;
      } else if (isCurrency) {
        length = 38;
      } else if (isBoolean) {
        return 1;
      } else if (isDate) {
        return 10;
      } else if (isDateTime) {
        return 16;
      } else {
        length = 2000;
      }

      if (maxLength <= length) {
        return length;
      }

      // Only string lengths above 2000 are rounded up to the next multiple of 1000: 2500 gives
      // 3000, and 3000 gives 4000.
      return (length == 2000) ? ((maxLength / 1000) + 1) * 1000 : maxLength;
    }

  }
}

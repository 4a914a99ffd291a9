/*
 * Formats the attribute value as en-US currency with a configurable number of decimal places. av
 * is read through ErrorContext.YU with 0 as the fallback, and the first token is read through
 * ToInt with 2 as the fallback.
 */
using System;
using System.Globalization;

namespace GoogleSheets {
  class CurrencyFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | currency([integer_count])]'" +
            " desc='Returns the numeric value formatted as currency.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='count' desc='The optional number specifying how many " +
              "places to the right of the decimal are displayed. The default is " +
              "2.' default='2'/>"+
          "<output desc='The original value, formatted as currency.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      int precision = 2;
      if(toks != null && toks.Length > 0){
        precision = ErrorContext.ToInt(toks[0], 2);
      }
      double num = ErrorContext.YU(av, 0);

      // A new CultureInfo built with useUserOverride false ignores local overrides, and its
      // NumberFormat is writable, so the digit change affects only this call. With 2 places,
      // 1234.5 becomes "$1,234.50".
      NumberFormatInfo currencyInfo = (new CultureInfo("en-US", false)).NumberFormat;
      // A negative precision keeps the culture's own digit count. The setter rejects values above
      // 99 with ArgumentOutOfRangeException.
      if(precision >= 0){
        currencyInfo.CurrencyDecimalDigits = precision; 
      }
      return num.ToString("C", currencyInfo); 
    }
  }
}

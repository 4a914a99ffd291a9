/*
 * Formats the attribute value as an en-US number with group separators and a chosen count of
 * decimal places, defaulting to 2. It mirrors CurrencyFormatter but uses the "N" format and
 * NumberDecimalDigits.
 */
using System;
using System.Globalization;

namespace GoogleSheets {
  class DecimalFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | decimal([integer_count])]'" +
            " desc='Returns the numeric value formatted as a decimal number.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='count' desc='The optional number that indicates how many " +
              "places to the right of the decimal are displayed. Default is " +
              "2.' default='2'/>"+
          "<output desc='The original value formated as decimal.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      int precision = 2;
      if(toks != null && toks.Length > 0){
        precision = ErrorContext.ToInt(toks[0], 2);
      }
      double num = ErrorContext.YU(av, 0);

      // A fresh en-US culture without user overrides is writable, so the digit change stays local.
      // Precision 2 turns 1234.5 into "1,234.50". A negative precision keeps the culture's own
      // digit count.
      NumberFormatInfo numberInfo = (new CultureInfo("en-US", false)).NumberFormat;
      if(precision >= 0){
        numberInfo.NumberDecimalDigits = precision;
      }
      return num.ToString("N", numberInfo);
    }
  }
}

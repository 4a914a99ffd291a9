/*
 * Measures the difference between the attribute date and a second date in a chosen unit. Evaluate
 * takes the unit from toks[0] and the second date from toks[1] via NumberFormatter.K, falling back
 * to NumberFormatter.R(). It takes an input format from toks[2], which is used for both dates. It
 * then returns ErrorContext.ff of date1.p(date2, ts_type), and failures become an ApiException
 * carrying ErrorContext.ar(e).
 */
using System;

namespace GoogleSheets {
  class DateDiffFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
         "([interval][, value][, inputformat])]'" +
            " desc='Returns the difference (in units specified by the first parameter) between" +
            " now and the date specified by the second parameter.'"+ ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='interval' desc='The optional interval you want the result in. Specify day, " +
            "hour, minute, second, or millisecond.' " +
            "default='Minute' values='Day,Hour,Minute,Second,Millisecond'/>"+
          "<input name='value' desc='The optional string representation of the date " +
            "to compare with attribute value. Default is now.'/>"+
          "<input name='inputformat' desc='The optional input format specifier. Default " +
            "is autodetected.'/>"+
          "<output desc='The difference between the two dates.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      try {
      // parameters
      string type = "Minute";
      string ifmt = null;
      NumberFormatter date2 = NumberFormatter.R(); // parameter date
      if(toks != null){
        if(toks.Length > 0){ type = ErrorContext.YI(toks[0], "Minute"); }
        // toks[2] is read before toks[1] because K needs the input format. Unlike
        // DateCompareFormatter, a blank second token is still passed to K.
        if(toks.Length > 2){ ifmt = toks[2]; }
        if(toks.Length > 1){
          date2 = NumberFormatter.K(toks[1], ifmt);
        }
      }
      type = type.ToLower();
      // The unit codes are day 0, hour 1, minute 2, second 3 and millisecond 4. An unrecognized
      // unit leaves -1 and is still passed to p rather than rejected, so "week" reaches p with -1.
      int ts_type = -1;
      if(type.Equals("day")   )      ts_type = 0;
      else if(type.Equals("hour")    ) ts_type = 1;
      else if(type.Equals("minute")  ) ts_type = 2;
      else if(type.Equals("second")  ) ts_type = 3;
      else if(type.Equals("millisecond")) ts_type = 4;

      NumberFormatter date1 = ErrorContext.an(av, NumberFormatter.R(), ifmt); // attribute date
      return ErrorContext.ff(date1.p(date2, ts_type));
      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

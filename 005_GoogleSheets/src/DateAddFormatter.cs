/*
 * Shifts the date in the attribute value by a whole number of a named unit and formats the result.
 * Evaluate reads up to four optional tokens: unit, amount, output format and input format. It
 * turns av into a NumberFormatter through ErrorContext.an with NumberFormatter.R() and the input
 * format, calls the one NumberFormatter method matched to the unit, and renders the result with
 * Mv. Any failure inside is rethrown as an ApiException carrying ErrorContext.ar of the original
 * exception.
 */
using System;

namespace GoogleSheets {
  class DateAddFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
           "([interval][, integer_value][, outputformat]"+
              "[, inputformat])]'" +
            " desc='Returns a string value of the datetime that results from adding the " +
            "specified number interval (a signed integer) to the specified date part of the date.'"+ ">"+
          "<ns prefix='Date'           name=http://www.formatlib.example/formatters/date />"+
          "<input name='interval' desc='The optional interval you want to add.  Specify " +
            "year, month, day, hour, minute, second, or millisecond.' "+
            "default='Minute' values='Year,Month,Day,Hour,Minute,Second,Millisecond'/>"+
          "<input name='value' desc='The optional number of " +
              "intervals you want to add. Can either be positive for dates in the future or negative for " +
              "dates in the past.' default='1'/>"+
          "<input name='outputformat' desc='The optional output format specifier. Valid " +
            "specifiers include d(short date pattern), D(long date " +
            "pattern), f(long date/short time pattern), F(long date/time " +
            "pattern), g(general short date/time pattern), G(general short date/long time " +
            "pattern), r or R(RFC1123 pattern), s(sortable date/time pattern), " +
            "t(short time pattern), T(long time pattern), file(Windows file time), " +
            "MM/dd/yy, etc.' />"+
          "<input name='inputformat' desc='The optional input format " +
            "specifier. Default is autodetected.'/>"+
          "<output desc='String representation of the modified date and time.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      try 
      {
      // parameters
      string type = "Minute";
      // The defaults are unit Minute, amount 1 and null for both formats. These are exactly what
      // reaches an and Mv when toks is null.
      int interval = 1;
      string ofmt = null;
      string ifmt = null;
      if(toks != null){
        // Blank tokens fall back to the defaults through YI and ToInt, so an empty interval still
        // means Minute.
        if(toks.Length > 0){ type = ErrorContext.YI(toks[0], "Minute"); }
        if(toks.Length > 1){ interval = ErrorContext.ToInt(toks[1], 1); }
        if(toks.Length > 2){ ofmt = toks[2]; }
        if(toks.Length > 3){ ifmt = toks[3]; }
        // When fY(ofmt) holds, the input format is reused for output, so toks
        // ["day","2","","yyyyMMdd"] renders with yyyyMMdd. This fallback happens only when toks is
        // non-null.
        if(ErrorContext.fY(ofmt)){
          ofmt = ifmt;
        }
      }
      
      NumberFormatter date = ErrorContext.an(av, NumberFormatter.R(), ifmt);
      // Lowercasing makes the unit case-insensitive, so "Day", "DAY" and "day" all reach the same
      // branch.
      type = type.ToLower();
      // Exactly one branch runs. An unknown unit throws an ApiException, which the catch below
      // wraps again in a second ApiException.
      if(type.Equals("year")          ) date.Ms(interval);
      else if(type.Equals("month")    ) date.B(interval);
      else if(type.Equals("day")      ) date.u(interval);
      else if(type.Equals("hour")     ) date.n(interval);
      else if(type.Equals("minute")   ) date.E(interval);
      else if(type.Equals("second")   ) date.Md(interval);
      else if(type.Equals("millisecond")) date.p(interval);
      else throw new ApiException(ErrorContext.GetFunctionName(this), "Wrong interval specified.");
      return(date.Mv(ofmt));
      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

/*
 * Evaluate passes av, NumberFormatter.R() and an optional input format from toks[0] to
 * ErrorContext.an. It then returns the date's parameterless p() through ErrorContext.fP; the help
 * describes this value as the day of the month.
 */
using System;

namespace GoogleSheets {
  class DayOfMonthFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
           "([inputformat])]'" +
            " desc='Returns the day component, expressed as a value between 1 and 31, " +
            "of the date represented by the attribute value.'"+ ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='inputformat' desc='The optional input format specifier. " +
            "Default is autodetected.'/>"+
          "<output desc='The number representation of the day of the month.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      try {
        string ifmt = null;
        if(toks != null && toks.Length > 0){
          ifmt = toks[0];
        }
        NumberFormatter date = ErrorContext.an(av, NumberFormatter.R(), ifmt);
        // This p() overload takes no arguments, unlike the p(interval) call in DateAddFormatter
        // and the p(date2, ts_type) call in DateDiffFormatter. Any exception here comes out as an
        // ApiException with ErrorContext.ar(e).
        return ErrorContext.fP(date.p());
      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

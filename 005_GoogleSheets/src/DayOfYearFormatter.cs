/*
 * Evaluate hands av, NumberFormatter.R() and an optional input format from toks[0] to
 * ErrorContext.an. It then returns the date's fY() formatted by ErrorContext.fP; the help
 * describes this value as a day of the year from 1 to 366.
 */
using System;

namespace GoogleSheets {
  class DayOfYearFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
           "([inputformat])]'" +
            " desc='Returns the day of year expressed as a value between 1 and 366 " +
            "for the date represented by the attribute value.'"+ ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='inputformat' desc='The optional input format specifier. " +
            "Default is autodetected.'/>"+
          "<output desc='The number representation of the day of the year.' />"+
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
        // date.fY() is a NumberFormatter member, separate from the ErrorContext.fY test used
        // elsewhere. Any exception here is rethrown as an ApiException with ErrorContext.ar(e).
        return ErrorContext.fP(date.fY());
      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

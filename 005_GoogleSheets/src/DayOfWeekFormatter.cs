/*
 * Names the weekday of the attribute date in English. The date is obtained through ErrorContext.an
 * with an optional input format from toks[0]. W() is then shifted into a Monday-first index, and a
 * switch maps that index to a fixed day name.
 */
using System;

namespace GoogleSheets {
  class DayOfWeekFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
           "([inputformat])]'" +
            " desc='Returns the day of week for the date represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='inputformat' desc='The optional input format specifier. " +
            "Default is autodetected.'/>"+
          "<output desc='The day of the week.' />"+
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
        // Subtracting one maps W() values 1 through 7 to indexes 0 (Monday) through 6 (Sunday). A
        // W() of 0 gives -1, which is reset to 6, so both 0 and 7 produce Sunday. Any W() above 7
        // hits the default case, and the catch rewraps that ApiException.
        int dow = date.W() - 1;
        if(dow < 0){
          dow = 6;
        }
        switch(dow){
          case 0: return "Monday";
          case 1: return "Tuesday";
          case 2: return "Wednesday";
          case 3: return "Thursday";
          case 4: return "Friday";
          case 5: return "Saturday";
          case 6: return "Sunday";
          default:
            throw new ApiException(ErrorContext.GetFunctionName(this), "Unknown day of week.");
        }
      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

/*
 * Compares the date in the attribute value with a date given as the first token. When that token
 * is absent or fY holds for it, NumberFormatter.R() is used instead. The signed result of Mf is
 * returned through ErrorContext.fP. Both dates use the same optional input format, toks[1], and
 * any exception is rethrown as an ApiException carrying ErrorContext.ar(e).
 */
using System;

namespace GoogleSheets {
  class DateCompareFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
        "([value][, inputformat])]'"+
        " desc='Returns a signed number indicating the relative " +
        "values of dates represented by the attribute value and " +
        "parameter value.'" + ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='value' desc='The optional string representation " +
              "of the date that will be compared with the attribute value. " +
              "Default is now.'/>"+
          "<input name='inputformat' desc='The optional input format " +
              "specifier. Default is autodetected.'/>"+
          "<output desc='A signed number that will be less than 0 if date " + 
              "represented by attribute value is after the date represented " +
              "by parameter value, 0 if they are they same, greater than 0 if " +
              " if date represented by attribute value is before the date " +
              "represented by parameter value.'/>" +
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      try {
        NumberFormatter d2 = NumberFormatter.R(); // parameter date
        string ifmt = null;
        if(toks!=null){
            // The input format is read before toks[0] because the K(toks[0], ifmt) call just below
            // needs it.
            if(toks.Length > 1){
                ifmt = toks[1];
            }
            if(toks.Length > 0 && !ErrorContext.fY(toks[0])){
                d2 = NumberFormatter.K(toks[0], ifmt);
            }
        }
        // The attribute date goes through ErrorContext.an with R() and the same ifmt, so a format
        // given for the parameter date also governs av.
        NumberFormatter d1 = ErrorContext.an(av, NumberFormatter.R(), ifmt);

        return ErrorContext.fP(d1.Mf(d2));

      } catch(Exception e){
        throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
      }
    }
  }
}

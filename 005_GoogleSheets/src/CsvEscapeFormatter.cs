/*
 * Hands the attribute value to ErrorContext.aZ and returns its result, ignoring all tokens;
 * GetHelp returns fixed text describing a single-line CSV-escaped output.
 */
using System;

namespace GoogleSheets {
  class CsvEscapeFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | csvescape()]'" +
            " desc='Converts the attribute value to a CSV-escaped, " +
            "single-line string.'" + ">"+
          "<ns prefix=String"+
            "         name=http://www.formatlib.example/formatters/string />"+
          "<output desc='A CSV-escaped version of the attribute value.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      return(ErrorContext.aZ(av));
    }
  }
}

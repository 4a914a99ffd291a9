/*
 * Replaces an empty attribute value with the required first token. A non-empty av is returned
 * unchanged unless a second token is given, in which case that token replaces it.
 */
using System;

namespace GoogleSheets {
  class EmptyFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | empty(value)]'" +
            " desc='Returns the specified value if the attribute value is empty, otherwise the " +
            "original attribute value.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='value'      desc='The value that will be used if the attribute is empty.' "+
            "required='true' />"+
          "<output desc='The result of the empty comparison.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      string s;
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set one parameter.");
      }
      // Only length zero counts as empty here, so whitespace is kept. For example, av " " with
      // ["x"] returns " ", while av "" returns "x".
      if(av.Length <= 0){
        s = toks[0];
      } else {
        if(toks.Length < 2){
          s = av;
        } else {
          s = toks[1];
        }
      }
      return s;
    }
  }
}

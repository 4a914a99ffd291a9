/*
 * Compares the attribute value with the required first token and returns the second or third
 * token, defaulting to "true" and "false". GetHelp builds its title from
 * ErrorContext.GetFunctionName(this).
 */
using System;

namespace GoogleSheets {
  class EqualsFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) +
           "(value[, ifequals][, ifnotequals])]'" +
            " desc='Compares the attribute value with the first parameter value and " +
            "returns true (or ifequals) if they are equal and false (or ifnotequals) if they are not.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='value' desc='The string to compare with the attribute value.' " +
              "required='true' />"+
          "<input name='ifequals' desc='The optional value returned if the attribute " +
              "value equals the value represented by the first parameter.' default= 'true' />"+
          "<input name='ifnotequals' desc='The optional value returned if the attribute " +
              "value does not equal the value represented by the first parameter.' default= 'false' />"+
          "<output desc='The string true/false or equals/notequals as described.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // parameters
      string istrue = "true";
      string isfalse = "false";
      // toks must hold at least one entry. Entries beyond the third are ignored.
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
      }else{
        if(toks.Length > 1){ istrue = toks[1]; }
        if(toks.Length > 2){ isfalse = toks[2]; }
      }
      // string.Equals(string) is ordinal and case-sensitive, so av "Yes" against "yes" returns the
      // not-equal value. Leading or trailing spaces also make the values differ.
      return (av.Equals(toks[0])) ? istrue : isfalse;
    }
  }
}

/*
 * Tests whether the attribute value contains the first token and answers with a string the caller
 * can choose. GetHelp returns fixed usage text whose title is built from
 * ErrorContext.GetFunctionName(this), and Evaluate performs the check.
 */
using System;

namespace GoogleSheets {
  class ContainsFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + 
           "(value[, ifcontains][, ifnotcontains])]'" +
            " desc='Returns true (or ifcontains) if the attribute value " +
            "contains the parameter value, false (or ifnotcontains) otherwise.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='value' desc='The string to find from the attribute " +
            "value.' required='true' />"+
          "<input name='ifcontains'"+
              "    desc='The optional value returned if the attribute " + 
              "value contains the parameter value.' default='true'  />"+
          "<input name='ifnotcontains'"+ 
              " desc='The optional value returned if the attribute " +
              "value does not contain the parameter value.' default='false' />"+
          "<output desc='The string true/false or ifcontains/ifnotcontains " +
              "as described.'/>"+
        "</mirorel:info>";
      return s;
    }

    /// <summary>
    /// toks[0] is required. When toks[1] and toks[2] are present they replace the default "true"
    /// and "false" results, and any tokens past the third are ignored.
    /// </summary>
    public override string Evaluate(string av, string[] toks){
      string istrue = "true";
      string isfalse = "false";
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
      }else{
        if(toks.Length > 1){ istrue = toks[1]; }
        if(toks.Length > 2){ isfalse = toks[2]; }
      }
      // IndexOf(string) compares using the current culture and is case-sensitive. An empty toks[0]
      // is found at position 0, so it always yields istrue. For example, av "report.csv" with toks
      // ["csv","yes"] gives "yes".
      return (av.IndexOf(toks[0]) >= 0) ? istrue : isfalse;
    }
  }
}

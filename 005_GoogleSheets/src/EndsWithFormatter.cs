/*
 * Tests whether the attribute value ends with the required first token. It returns the second or
 * third token, or "true" or "false" by default.
 */
using System;

namespace GoogleSheets {

  class EndsWithFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | endswith(substring[, iftrue][, iffalse])]'" +
            " desc='Determines whether the attribute value ends with the specified parameter. " +
            "Returns true (or iftrue) if the attribute ends with the value and false (or iffalse) " +
            "if not.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='substring' desc='The string expected at the end.' required='true' />"+
          "<input name='iftrue' desc='The optional value returned if the attribute " +
              "value ends with the parameter value.' default= 'true' />"+
          "<input name='iffalse' desc='The optional value returned if the attribute " +
              "value does not end with the parameter value.' default= 'false' />"+
          "<output desc='The string true/false or iftrue/iffalse as described.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // parameters
      string istrue;
      string isfalse;
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
      }else{
        // Tokens past the third are ignored. With toks ["ing","yes","no"], av "running" gives
        // "yes" and av "run" gives "no".
        istrue = ((toks != null && toks.Length > 1 ) ? toks[1] : "true");
        isfalse = ((toks != null && toks.Length > 2 ) ? toks[2] : "false");
      }
      // string.EndsWith(string) compares using the current culture and is case-sensitive, so
      // "running" does not end with "ING". An empty toks[0] matches every av.
      if(av.EndsWith(toks[0]))
        return istrue;
      else 
        return isfalse;
    }
  }
}

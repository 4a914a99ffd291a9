/*
 * Substitutes a value when the attribute is missing. Evaluate returns toks[0], or "" when there
 * are no tokens, for a null attribute. Otherwise it returns the attribute itself or, when given,
 * toks[1].
 */
using System;

namespace GoogleSheets {
  class DefaultValueFormatter : BaseFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | def([notexists][, exists])]'" +
            " desc='Checks for the existence of an attribute and returns the " +
            "specified parameter value if it does not.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='notexists'"+
              "    desc='The optional value to return if the attribute value " +
              "does not exist.' default=''/>"+
          "<input name='exists' desc='The optional value to return if the original " +
              "attribute exists. If not specified, the original value of the " +
              "attribute is returned.'/>"+
          "<output desc='Returns the first parameter if the attribute does not " +
              "exist, the second parameter if it does.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // Only null counts as missing, so an empty av is returned as is. For example, av "" with
      // toks ["n"] gives "", av null with no tokens gives "", and av "x" with ["n","y"] gives "y".
      string exists = (toks.Length < 2) ? av : toks[1];
      if(av == null){
        return (toks.Length < 1) ? "" : toks[0];
      }
      return exists;
    }
  }
}

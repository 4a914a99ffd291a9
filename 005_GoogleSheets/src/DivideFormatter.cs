/*
 * Divides the numeric attribute value by the first token, or by 2 when no token is given, and
 * formats the quotient with ErrorContext.fa. DivideAliasFormatter inherits this.
 */
using System;

namespace GoogleSheets {
  class DivideFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([value])]'" +
            " desc='Returns the result of dividing the numeric attribute value by the " +
            "specified value of the parameter.'"+ ">"+
          "<ns prefix=Math"+
              "             name=http://www.formatlib.example/formatters/math />"+
          "<input name='value' desc='The optional numeric value to divide the numeric " +
              "attribute value by. Default is 2.' default='2'/>"+
          "<output desc='The results of dividing the numeric attribute value with " +
              "the specified parameter value.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // parameters
      double num1 = ErrorContext.YU(av, 0);
      double num2 = 2;
      if(toks != null && toks.Length > 0){
        num2 = ErrorContext.YU(toks[0], 2);
      }
      // Both operands are doubles, so a zero divisor yields infinity or NaN instead of throwing.
      // If YU gives 9 for av and no token is passed, fa receives 4.5.
      return ErrorContext.fa(num1 / num2);
    }
  }

  class DivideAliasFormatter : DivideFormatter {}
}

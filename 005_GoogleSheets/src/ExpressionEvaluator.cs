/*
 * Evaluates the expression in toks[0] with toks[1..] as its values, passing them to
 * ExpressionNode.g(expression, 1).h. The class implements IFunction directly rather than extending
 * ArgumentFormatter. It turns a ParseException into a ParameterMissingException whose message can
 * mark the failing position.
 */
using System;

namespace GoogleSheets {
  class ExpressionEvaluator : IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | expr(expression[, param1][, param2]...)]'" +
            " desc='Evaluates the mathematical expression.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='expression' desc='The expression.'/>"+
          "<output desc='The value of the expression.'/>"+
        "</mirorel:info>";
      return s;
    }

    public string EvaluateExpression(string[] av, string[] toks){
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set one parameter.");
      }
      string expression = toks[0];
      if(ErrorContext.fY(expression)){
        return expression;
      }
      try{
        // toks.Length is at least 1 here, so values may be empty. For example, toks
        // ["a+b","1","2"] yields values ["1","2"].
        string[] values = new string[toks.Length - 1];
        
        if(toks.Length > 1){
          Array.Copy(toks, 1, values, 0, toks.Length - 1);
        }
        
        // evaluate
        return ExpressionNode.g(expression, 1).h(values);
      } catch(ParseException e){
        string err = "Invalid expression syntax.";
        if(e.GetPosition() > 0){
          err += ErrorContext.ary + expression + ErrorContext.ary;
          // GetPosition()-1 spaces precede the caret, so position 3 gives two spaces. A position
          // of 0 or less leaves only the base message.
          for(int i=0; i<e.GetPosition()-1; i++){
            err += " ";
          }
          err += "^";
        }
        throw new ParameterMissingException(err);
      }
    }
  }
}

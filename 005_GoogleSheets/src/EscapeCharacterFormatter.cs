/*
 * Prefixes each lone occurrence of one character in the attribute value with another character. A
 * doubled occurrence is collapsed to a single copy without a prefix.
 */
namespace GoogleSheets {
  class EscapeCharacterFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | escapecharacter(toescape, " +
          "escapewith)]'" +
            " desc='Escapes toescape with escapewith.'"+ ">"+
          "<ns prefix=HTML"+
            "             name=http://www.formatlib.example/formatters/html />"+
          "<input name='toescape' desc='The character to escape.' required='true' />"+
          "<input name='escapewith' desc='The character to escape the character.' required='true' />"+
          "<output desc='The escaped string.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      if(toks.Length < 2){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You passed an incorrect number of arguments to " + ErrorContext.GetFunctionName(this));
      }else{
        if(toks[0].Length <= 0 || toks[1].Length <= 0){
          throw new ApiException(ErrorContext.GetFunctionName(this), "You passed incorrect arguments to " + ErrorContext.GetFunctionName(this));
        }
      }
      string escaped = "";

      // Only the first character of each token counts, so tokens "ab" and "cd" act as 'a' and 'c'.
      // The checks above guarantee that both tokens are non-empty.
      char toescape = toks[0][0];
      char escapewith = toks[1][0];

      for(int i = 0; i < av.Length; i++){
        // With toescape '"' and escapewith '\', a"b becomes a\"b. a""b becomes a"b because i++
        // skips the second quote. A trailing quote, as in ab", becomes ab\".
        if(av[i] == toescape){
          if((i + 1) < av.Length){
            if(av[i + 1] != toescape){
              escaped += escapewith;
              escaped += av[i];
            }else{
              escaped += av[i];
              i++;
            }
          }else{
            escaped += escapewith;
            escaped += av[i];
          }
        }else{
          escaped += av[i];
        }
      }
      return escaped;
    }
  }
}

/*
 * Returns the first token (default "true") when ErrorContext.fY(av) is false and
 * ErrorContext.PV(av) is true. Otherwise it returns the second token (default "false").
 */
namespace GoogleSheets {
  class FileExistsFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | fileexists([ifexist][, ifnotexist])]'" +
            " desc='Returns true (or ifexist) if the file exists, false " +
            "(or ifnotexist) otherwise.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<input name='ifexist' desc='The optional value returned if the file exists.' "+
              "default= 'true' />"+
          "<input name='ifnotexist' desc='The optional value returned if the file does not " +
              "exist.' default= 'false' />"+
          "<output desc='The string true/false or ifexist/ifnotexist as described.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // A null toks uses both defaults, and tokens beyond the second are ignored.
      string istrue = (toks != null && toks.Length > 0 ) ? toks[0] : "true";
      string isfalse = (toks != null && toks.Length > 1 ) ? toks[1] : "false";
      // PV is reached only when fY(av) is false. DirectoryExistsFormatter adds a Pb check between
      // the two.
      return (!ErrorContext.fY(av) && ErrorContext.PV(av)) 
          ? istrue
          : isfalse;
    }
  }
}

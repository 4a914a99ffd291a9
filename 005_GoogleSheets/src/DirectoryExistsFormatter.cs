/*
 * Answers with one of two strings the caller can choose, "true" and "false" by default. The choice
 * depends on three ErrorContext checks on the attribute value.
 */
namespace GoogleSheets {
  class DirectoryExistsFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | direxists([ifexist]" +
           "[, ifnotexist])]'" +
            " desc='Returns true (or ifexist) if the directory exists, false" +
            " (or ifnotexist) otherwise.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<input name='ifexist' desc='The optional value returned if the directory exists.' "+
              "default= 'true' />"+
          "<input name='ifnotexist' desc='The optional value returned if the directory does "+
              "not exist.' default= 'false' />"+
          "<output desc='The string true/false or ifexist/ifnotexist as described.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      string istrue = (toks != null && toks.Length > 0 ) ? toks[0] : "true";
      string isfalse = (toks != null && toks.Length > 1 ) ? toks[1] : "false";
      // The && chain stops at the first failing check, so Pb runs only when fY(av) is false, and
      // PV runs only after Pb passes. FileExistsFormatter uses the same test without Pb.
      return (!ErrorContext.fY(av) && ErrorContext.Pb(av) && ErrorContext.PV(av)) 
          ? istrue
          : isfalse;
    }
  }
}

/*
 * Returns the last path segment of av through Path.GetFileName. FileNameAliasFormatter inherits
 * the same behaviour.
 */
namespace GoogleSheets {
  class FileNameFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the file name from the path represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc='The name of the file including the file extension.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // An empty string comes back before GetFileName runs when fY(av) or Pb(av) is true.
      // Otherwise "a/b/c.txt" gives "c.txt", and a trailing separator, as in "a/b/", gives "".
      if(ErrorContext.fY(av) || ErrorContext.Pb(av)){ return ""; }
      return System.IO.Path.GetFileName(av);
    }
  }

  class FileNameAliasFormatter : FileNameFormatter {}
}

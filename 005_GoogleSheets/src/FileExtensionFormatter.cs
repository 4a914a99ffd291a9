/*
 * Returns the extension of the path in av via Path.GetExtension, or "" when ErrorContext.fY(av)
 * holds. FileExtensionAliasFormatter inherits this.
 */
namespace GoogleSheets {
  class FileExtensionFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the file extension from the path represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc=\"The extension of the file; i.e., '.htm'.\"/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      if(ErrorContext.fY(av)){ return ""; }
      // The result keeps the leading dot, and only the last extension counts. For example,
      // "a/report.tar.gz" gives ".gz", and a name without a dot gives "".
      return System.IO.Path.GetExtension(av);
    }
  }

  class FileExtensionAliasFormatter : FileExtensionFormatter {}
}

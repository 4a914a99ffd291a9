/*
 * Reports the size in bytes of the file named by av, read from FileInfo.Length and turned into a
 * string. FileSizeAliasFormatter inherits it.
 */
namespace GoogleSheets {
  class FileSizeFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the file size from the path represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc='The size of the file.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      if(ErrorContext.fY(av)){ return ""; }
      // FileInfo.Length throws FileNotFoundException when the path does not name an existing file,
      // and that exception leaves Evaluate unwrapped.
      System.IO.FileInfo fi = new System.IO.FileInfo(av);
      return "" + fi.Length;
    }
  }

  class FileSizeAliasFormatter : FileSizeFormatter {}
}

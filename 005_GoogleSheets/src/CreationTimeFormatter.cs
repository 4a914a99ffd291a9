/*
 * Reports a file's creation time. Evaluate treats the attribute value as a path, reads
 * FileInfo.CreationTime, wraps it in a NumberFormatter and returns Mv("s").
 * CreationTimeAliasFormatter inherits this unchanged.
 */
namespace GoogleSheets {
  class CreationTimeFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the creation time of the file represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc='The creation time of a file.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // When ErrorContext.fY(av) is true, no FileInfo is built and an empty string comes back.
      if(ErrorContext.fY(av)){ return ""; }
      System.IO.FileInfo fi = new System.IO.FileInfo(av);
      NumberFormatter temp = new NumberFormatter(fi.CreationTime);
      return temp.Mv("s");
    }
  }

  class CreationTimeAliasFormatter : CreationTimeFormatter {}
}

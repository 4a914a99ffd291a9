/*
 * Reports a file's last write time. Evaluate reads FileInfo.LastWriteTime for the path in av,
 * wraps it in a NumberFormatter and returns Mv("s"). LastWriteTimeAliasFormatter inherits this
 * unchanged.
 */
namespace GoogleSheets {
  class LastWriteTimeFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the last modification time of the file represented by the " +
            "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc='The last modification time of a file.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // When ErrorContext.fY(av) is true, no FileInfo is built and "" is returned.
      // CreationTimeFormatter follows the same steps using CreationTime.
      if(ErrorContext.fY(av)){ return ""; }
      System.IO.FileInfo fi = new System.IO.FileInfo(av);
      NumberFormatter temp = new NumberFormatter(fi.LastWriteTime);
      return temp.Mv("s");
    }
  }

  class LastWriteTimeAliasFormatter : LastWriteTimeFormatter {}
}

/*
 * Returns the directory part of the path in av, taken from ErrorContext.Pi. When Pi throws, the
 * path is instead cut by hand at the last separator. DirectoryNameAliasFormatter inherits this
 * unchanged.
 */
using System;

namespace GoogleSheets {
  class DirectoryNameFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]'" +
            " desc='Returns the directory name from the path represented by the "+
          "attribute value.'"+ ">"+
          "<ns prefix='Path'" +
              "           name='http://www.formatlib.example/formatters/path' />"+
          "<output desc='The directory name.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      if(!ErrorContext.fY(av)){
        try {
          return ErrorContext.Pi(av);
        } catch(Exception){
          // Either slash counts, and the later one wins. For example, "a/b\\c.txt" keeps "a/b",
          // "/x" gives "", and "file" with no separator is returned whole. A result of "." or ".."
          // becomes empty.
          int si = Math.Max(av.LastIndexOf("\\"), av.LastIndexOf("/"));
          string s2 = av;
          if(si >= 0){
            s2 = s2.Substring(0, si);
          }
          if(s2.Equals("..") || s2.Equals(".")){
            return "";
          }
          return s2;
        }
      } else {
        return "";
      }
    }
  }

  class DirectoryNameAliasFormatter : DirectoryNameFormatter {}
}

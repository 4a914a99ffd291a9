/*
 * Replaces every tab in the attribute value with a run of spaces. The run's length is the first
 * token, or 8 when no token is given.
 */
using System;

namespace GoogleSheets {
  class ExtendTabsFormatter : ArgumentFormatter, IFunction {
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | extendtabs([integer_width])]'"+
            " desc='Replaces all tab characters found in the attribute value " + 
              "with spaces. If the tab size specified by the parameter is not " + 
              "given, a default tab size of 8 characters is used.'"+ ">"+
          "<ns prefix=String"+
              "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='width'"+
              " desc='The optional tab width, defaults to 8 if not specified.'"+
              " default='8' />"+
          "<output desc='The original string value with tabs replaced " +
            "by space characters.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      int width = 8;
      if(toks != null && toks.Length > 0){ 
        width = ErrorContext.ToInt(toks[0], 8);
      }
      string extender = "";
      int i;
      // Each tab becomes a fixed number of spaces rather than padding to the next tab stop, so
      // width 4 turns "ab\tc" into "ab    c". A width of zero or less leaves extender empty, so
      // tabs are simply removed.
      for(i=0; i<width; i++){ extender += " "; }
      return av.Replace("\t", extender);
    }
  }
}

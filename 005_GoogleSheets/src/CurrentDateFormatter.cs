/*
 * Returns the result of NumberFormatter.R().Mv, ignoring the attribute value and passing the first
 * token, or null when toks is null or empty. NowFormatter inherits both methods and differs only
 * in type. The help title lowercases the GetFunctionName result for whichever instance is asked,
 * so each type gets its own title.
 */
using System;

namespace GoogleSheets {
  class CurrentDateFormatter : BaseFormatter, IFunction {
    internal static char[] Separators;

    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this).ToLower() +
           "([outputformat])]'" +
            " desc='Returns the current system date and time in the format " +
            "specified by the parameter if one was provided.'"+ ">"+
          "<ns prefix='Date'" +
              "           name=http://www.formatlib.example/formatters/date />"+
          "<input name='outputformat' desc='The optional format specifier. " +
              "Valid specifiers include d (short date pattern), D (long date pattern), " +
              "f (long date/short time pattern), F (long date/time pattern), " +
              "g (general short date/time pattern), G (general short date/long time pattern), " +
              "r or R (RFC1123 pattern), s (sortable date/time pattern), " +
              "t (short time pattern), T long time pattern), file (Windows file time), " +
              "MM/dd/yy, etc.'"+
              " default=' ' />"+
          "<output desc='The current system date formatted as specified.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      // Unlike the ArgumentFormatter subclasses in this group, this class derives from
      // BaseFormatter. A null or empty toks is tolerated here and sends null to Mv.
      return(NumberFormatter.R().Mv((toks != null && toks.Length > 0) ? toks[0] : null));
    }
  }

  class NowFormatter : CurrentDateFormatter {}
}

/*
 * Counts how many times the first token occurs in the attribute value and returns that count
 * formatted through ErrorContext.fP. GetHelp only returns fixed usage text.
 */
using System; 

namespace GoogleSheets {
  class CountFormatter : ArgumentFormatter, IFunction {
    // Returns the count of string occurrences
    public string GetHelp(){
      string s = "";
      s +=
        "<mirorel:info title='[rss:attr | count(substring)]'" +
            " desc='Returns the number of occurrences in the attribute value of" +
              " a substring specified by the first parameter.'" + ">"+
          "<ns prefix=String"+
            "         name=http://www.formatlib.example/formatters/string />"+
          "<input name='substring' desc='The substring to search for in the " +
            "attribute value.' required='true' />"+
          "<output desc='The number of occurrences of the substring.'/>"+
        "</mirorel:info>";
      return s;
    }

    public override string Evaluate(string av, string[] toks){
      if(toks.Length < 1){
        throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
      }
      string myN = toks[0];
      int count = 0;
      int ind = 0;
      // Each search resumes just past the previous match, so matches never overlap. For example,
      // av "abab" with "ab" finds index 0 and then 2 and counts 2, while "aaa" with "aa" counts 1.
      // The fY check on myN runs before every search.
      while(!ErrorContext.fY(myN) && ((ind = av.IndexOf(myN, ind)) != -1)){
        ind += myN.Length;
        count++;
      }
      return ErrorContext.fP(count);
    }
  }
}

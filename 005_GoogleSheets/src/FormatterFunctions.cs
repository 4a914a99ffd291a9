/*
 * Formatter functions that turn an attribute value and its string parameters into output text,
 * each class pairing a help method, which returns an XML description string, with an evaluation
 * method. Classes deriving from BaseFormatter or ArgumentFormatter override Evaluate(string,
 * string[]) and get a single value. CurrentDirectory, GoogleMeterChart, GoogleQrCode and Implode
 * instead take an array of values and emit one piece per value or a joined string. Several take
 * optional trailing parameters as the strings to return for a true or false outcome, defaulting to
 * "true" and "false", and where a required parameter is checked its absence throws ApiException
 * carrying the function name. The empty subclasses reuse a parent's behavior unchanged, and
 * MirorelScriptColorizer keeps its colors and regexes in instance fields set by its constructor
 * and read on each Evaluate.
 */
using System;
using System.Xml;
using System.Collections.Specialized;
using System.Text.RegularExpressions;
using System.Data.SqlTypes;
using System.Timers;
using System.Windows.Forms;
using System.Net;
using System.Net.Sockets;
using System.Net.Mail;
using System.IO;
using System.IO.Compression;
using System.Management;
using System.Runtime.InteropServices;
using System.Transactions;
using System.Security.Cryptography;
using System.Security.Principal;
using Microsoft.VisualBasic;
namespace GoogleSheets{
	class CurrentFileTime : BaseFormatter, IFunction {
		public string GetCurrentFileTimeHelp(){
			// The function name is lower-cased here, unlike every other help string in this file
			// that calls GetFunctionName.
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this).ToLower() + "()]' desc='Returns the date and time for the current system file time.'><ns prefix='Date'           name=http://www.formatlib.example/formatters/date /><output desc='Current system file time expressed as a date and time.'/></mirorel:info>";
			return description;
		}

		/// <summary>
		/// Ignores info and args; the result is NumberFormatter.R() passed through Mv with the
		/// "file" specifier, the same specifier FromFileTime accepts as its output format.
		/// </summary>
		public override string Evaluate(string info, string[] args){
			string type = NumberFormatter.R().Mv("file");
			return type;
		}
	}

	class IndexOf2 : ArgumentFormatter, IFunction {
		public string GetIndexOfHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "(substring[, integer_startindex]) ]' desc='Returns the lowest zero-based index at which the substring is found in the attribute value.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='substring' desc='The string to search for in the attribute value.' required='true' /><input name='startindex' desc='The optional index at which to start the search.' default='0' /><output desc='The index at which the substring is found.  If the substring is not found, -1 is returned.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			// Only the substring is required; the start index is optional.
			if(args.Length < 1) {
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
			}
			// A second parameter goes through ErrorContext.ToInt with fallback 0; without one the
			// search starts at 0.
			int res = args.Length > 1 ? ErrorContext.ToInt(args[1],0) : 0;

			// Clamps the start into [0, info.Length-1] so IndexOf never gets an index past the
			// end: for "abc" a start of 10 becomes 2 and -3 becomes 0. For an empty info the Min
			// gives -1 and the following Max lifts it back to 0, so swapping these two lines would
			// pass -1 to IndexOf and throw.
			res = Math.Min(res, info.Length-1);
			res = Math.Max(res, 0);

			// String.IndexOf(string, int) uses the current culture's comparison and gives -1 when
			// absent; "abcabc" with ("c", "4") searches from 4 and finds 5, which fP turns into
			// the output.
			string endResult = ErrorContext.fP(info.IndexOf(args[0], res));
			return endResult;
		}
	}

	/// <summary>
	/// Inherits the whole of IndexOf2, help and Evaluate included, and adds nothing.
	/// </summary>
	class IndexOfAlias : IndexOf2 {}
	
	class XPathFlatten : BaseFormatter, IFunction {
		public string GetXPathFlattenHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "(xpath[, separator])]' desc='Uses the XPath to flatten an XML string. A comma is used to separate the outputs by default, but this can be changed by specifying the third parameter.'><input name='xpath' desc='The XPath used to select the nodes. The value of the nodes selected is output in a token-separated list.' required='true'/><input name='separator' desc='The optional token used to separate the items in the flattened response. Default is a comma (,).' default=','/><output desc='Result of adding the specified parameter value to the attribute value.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			ObjectList listOfValues = new ObjectList();
			// Default separator; a second parameter replaces it, and an empty one joins the values
			// with nothing between.
			string delimiter = ",";

			// When the fY check holds for info or no xpath parameter is given, parsing is skipped
			// and the empty list below yields an empty string.
			if(!ErrorContext.fY(info) && args.Length > 0){
				if(args.Length > 1){
					delimiter = args[1];
				}
				try{
					XmlDocument doc = new XmlDocument();
					// A null XmlResolver keeps LoadXml from fetching external DTDs or entities
					// that the document refers to.
					doc.XmlResolver = null;
					doc.LoadXml(info);
					XmlNode root = doc.DocumentElement;
					// The XPath is evaluated relative to the document element, so for
					// "<r><a>1</a><a>2</a></r>" the path "a" selects both a elements and the
					// output is "1,2"; an absolute path such as "/r/a" selects the same nodes.
					XmlNodeList nodeList = root.SelectNodes(args[0]);
					foreach(XmlNode nextNode in nodeList){
						// InnerText joins the text of all descendants, so an element with nested
						// children contributes one concatenated value.
						listOfValues.Add(nextNode.InnerText);
					}
				}catch(Exception e){
					// Malformed XML and an invalid XPath alike surface as
					// ParameterMissingException with the offending xpath appended to the message.
					throw new ParameterMissingException(ErrorContext.ar(e) + " For xpath = " + args[0]);
				}
			}
			ObjectList res2 = new ObjectList();
			// The collected values go in as one nested item of the outer list handed to
			// ErrorContext.at; its false skipEmpty flag keeps empty values in the joined text
			// rather than dropping them.
			res2.Add(listOfValues);
			string res3 = ErrorContext.at(res2, delimiter, false);
			string result = res3;
	
			return result;
		}
	}

	class FloorValue : ArgumentFormatter, IFunction {
		public string GetFloorValueHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]' desc='Returns the largest integer less than or equal to the numeric attribute value.'><ns prefix=Math             name=http://www.formatlib.example/formatters/math /><output desc='The largest integer greater than or equal to the specified attribute value.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			// The number ErrorContext.YU yields for info, with 0d as its fallback, is floored
			// toward negative infinity, so 2.9 gives 2 and -2.5 gives -3, and fa formats it.
			string val = ErrorContext.fa(Math.Floor(ErrorContext.YU(info, 0d)));
			return val;
		}
	}

	class FromFileTime : ArgumentFormatter, IFunction {
		public string GetFromFileTimeHelp(){
			string description = "<mirorel:info title='[rss:attr | fromfiletime([outputformat])]' desc='Converts a valid file time to a valid datetime value formatted as specified by the parameter if one was provided.'><ns prefix='Date'           name=http://www.formatlib.example/formatters/date /><input name='outputformat' desc='The optional output format specifier. Valid specifiers include d (short date pattern), D (long date pattern), f (long date/short time pattern), F (long date/time pattern), g (general short date/time pattern), G (general short date/long time pattern), r or R (RFC1123 pattern), s (sortable date/time pattern), t (short time pattern), T (long time pattern), file (Windows file time), MM/dd/yy, etc.' /><output desc='The filetime converted to a valid datetime string.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			try{
				// ErrorContext.Ye trims info and parses it as a long Windows file time that
				// DateTime.FromFileTime converts to local time; when the fY check holds for info,
				// NumberFormatter.R() is used instead.
				NumberFormatter fm = ErrorContext.Ye(info, NumberFormatter.R());
				// The first parameter, or null when there is none, goes to Mv as the output
				// format.
				return fm.Mv((args != null && args.Length > 0) ? args[0] : null);
			}catch(Exception e){
				// A non-numeric value, an overflowing number and an out-of-range file time are all
				// rethrown as ApiException tagged with the function name, so callers see one
				// exception type.
				throw new ApiException(ErrorContext.GetFunctionName(this), ErrorContext.ar(e));
			}
		}
	}

	class AbsolutePath : ArgumentFormatter, IFunction {
		public string GetAbsolutePathHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]' desc='Returns the absolute path for the specified path string.'><ns prefix='Path'           name='http://www.formatlib.example/formatters/path' /><output desc='The fully qualified location path.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			// When the fY check holds the result is an empty string; otherwise PD returns
			// Path.GetFullPath of the value, resolving a relative path against the process's
			// current directory, so docs\a.txt under C:\work gives C:\work\docs\a.txt.
			if(!ErrorContext.fY(info)) {
				return ErrorContext.PD(new FilePath(info));
			} else {
				return "";
			}
		}
	}

	/// <summary>
	/// Behaves exactly as AbsolutePath; it declares no members.
	/// </summary>
	class AbsolutePathAlias : AbsolutePath {}

	//getcwd
	class CurrentDirectory : IFunction {
		public string GetCurrentDirectoryHelp(){
			string description = "<mirorel:info title='[rss:attr | getcwd()]' desc='Returns the current working directory.'><ns prefix='Path'           name='http://www.formatlib.example/formatters/path' /><output desc='The current working directory.'/></mirorel:info>";
			return description;
		}

		public string EvaluateCurrentDirectory(string[] vals, string[] args){
			try{
				// The process-wide working directory, the same one relative paths resolve against
				// in AbsolutePath and IsChildPath; only IOException is wrapped in ApiException, so
				// other exceptions propagate unchanged.
				return System.IO.Directory.GetCurrentDirectory();
			}catch(IOException ex){
				throw new ApiException(ErrorContext.GetFunctionName(this), "Could not get current directory: " + ErrorContext.ar(ex));
			}
		}
	}
	
	class GetLength : ArgumentFormatter, IFunction {
		public string GetLengthHelp(){
			string description = "<mirorel:info title='[rss:attr | getlength()]' desc='Returns the number of characters in the attribute value.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><output desc='The number of characters.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string length;
			// When the fY check holds the count is 0; otherwise String.Length counts UTF-16 code
			// units, so "héllo" gives 5 while a character outside the Basic Multilingual Plane
			// counts as 2.
			if(ErrorContext.fY(info)) {
				length = ErrorContext.fP(0);
			} else {
				length = ErrorContext.fP(info.Length);
			}
			return length;
		}
	}

	class RootDirectory : ArgumentFormatter, IFunction {
		public string GetRootDirectoryHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]' desc='Returns the root directory for the specified path string.'><ns prefix='Path'           name='http://www.formatlib.example/formatters/path' /><output desc='The root directory path.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string root;
			if(ErrorContext.fY(info)) {
				root = "";
			} else {
				// Path.GetPathRoot through ErrorContext.Pw: on Windows C:\data\x.txt gives C:\ and
				// a relative data\x.txt gives an empty string.
				root = ErrorContext.Pw(info);
			}
			return root;
		}
	}

	class GoogleMeterChart : IFunction {
		public string GetGoogleMeterChartHelp(){
			string description = "<mirorel:info title='[rss:attr | googlemeter([label][, integer_width][, integer_height])]' desc='Returns a Google-o-meter chart pointing to the specified attribute value.'><ns prefix='Graphic'    name='http://www.formatlib.example/formatters/graphics' /><input name='label'  desc='The optional chart label.' default='' /><input name='width'  desc='The optional width of the chart. Default is 400.' default='400' /><input name='height' desc='The optional height of the chart. Default is 600.' default='600' /><output desc='Google-o-meter chart pointing to the specified attr value.'/></mirorel:info>";
			return description;
		}

		public string BuildGoogleMeterChart(string[] vals, string[] args){
			// Accumulates one img tag per value, concatenated with nothing between them; an empty
			// vals array yields an empty string.
			string huge = "";

			// Default size in pixels; the second and third parameters replace it, HTML-encoded,
			// which turns a quote into a character reference inside the single-quoted src
			// attribute.
			string width = "225";
			string height = "125";

			if(args.Length > 1){
				width=WebUtility.HtmlEncode(args[1]);
			}

			if(args.Length > 2){
				height=WebUtility.HtmlEncode(args[2]);
			}

			for (int i = 0; i < vals.Length; i++) {
				// Each value's label defaults to the value plus a percent sign; a first parameter
				// overrides it for every value alike.
				string label = vals[i] + "%";
				if(args.Length>0){
					label=args[0];
				}
				huge+="<img src='";
				// For value "70" and no parameters the tag's query reads
				// chs=225x125&cht=gom&chd=t:70&chl=70%, since HtmlEncode leaves digits and the
				// percent sign as they are.
				huge+="http://chart.apis.google.com/chart?chs=";
				huge+=width;
				huge+="x";
				huge+=height;
				huge+="&cht=gom&chd=t:";
				huge+=WebUtility.HtmlEncode(vals[i]);
				huge+="&chl=";
				huge+=WebUtility.HtmlEncode(label);
				huge+="'>";
			}
			return huge;
		}
	}

	class GoogleQrCode : IFunction {
		public string GetGoogleQrCodeHelp(){
			string description = "<mirorel:info title='[rss:attr | googleqrcode([integer_width][, integer_height][, encoding])]' desc='Returns a QR code that encodes the attribute value.'><ns prefix='Graphic'    name='http://www.formatlib.example/formatters/graphics' /><input name='width'  desc='The optional width of the output. Default is 400.' default='400' /><input name='height' desc='The optional height of the output. Default is 600.' default='600' /><input name='encoding' desc='The optional encoding of the output. Available encodings are Shift_JIS, UTF-8, or ISO-8859-1. Default is UTF-8.' /><output desc='Google-o-meter chart pointing to the specified attr value.'/></mirorel:info>";
			return description;
		}

		public string BuildGoogleQrCode(string[] vals, string[] args){
			string huge = "";

			string encoding = "UTF-8";

			// Default 150x150; the parameters are width, height and output encoding in that order,
			// each HTML-encoded before it is placed in the src attribute.
			string width = "150";
			string height = "150";
			if(args.Length > 0){
				width=WebUtility.HtmlEncode(args[0]);
			}

			if(args.Length > 1){
				height=WebUtility.HtmlEncode(args[1]);
			}

			if(args.Length > 2){
				encoding=WebUtility.HtmlEncode(args[2]);
			}

			// One img per value, the value carried in chl and the encoding in choe; for "hi" with
			// no parameters the query reads chs=150x150&cht=qr&chl=hi&choe=UTF-8.
			for (int i = 0; i < vals.Length; i++) {
				huge+="<img src='";
				huge+="http://chart.apis.google.com/chart?chs=";
				huge+=width;
				huge+="x";
				huge+=height;
				huge+="&cht=qr&chl=";
				huge+=WebUtility.HtmlEncode(vals[i]);
				huge+="&choe=";
				huge+=encoding;
				huge+="'>";
			}
			return huge;
		}
	}
		
	class IsGreater : ArgumentFormatter, IFunction {
		public string GetIsGreaterHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "(value[, ifgreater][, ifnotgreater])]' desc='Returns true (or ifgreater) if the attribute value is greater than the parameter value, false (or ifnotgreater) otherwise.'><ns prefix=Math             name=http://www.formatlib.example/formatters/math /><input name='value' desc='The numeric value to compare with the attribute value.' required='true' /><input name='ifgreater'    desc='The optional value returned if the attribute value is greater than the parameter value.' default='true'  /><input name='ifnotgreater' desc='The optional value returned if the attribute value is not greater than the parameter value.' default='false' /><output desc='The string true/false or ifgreater/ifnotgreater as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			// Only the comparison value is required; the result strings are optional.
			if(args.Length < 1){
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set one parameter.");
			}
			// Both sides come from ErrorContext.YU with 0d as fallback and are compared as
			// doubles, not as text.
			double _this = ErrorContext.YU(info, 0d);
			double other = ErrorContext.YU(args[0], 0d);
		
			string trueVal = args != null && args.Length > 1 ? args[1] : "true";
			string falseVal = args != null && args.Length > 2 ? args[2] : "false";

			// Strictly greater: when YU yields 10 for info and 7 for the parameter the second
			// parameter (default "true") is returned, while equal values return the third (default
			// "false").
			string yesno = (_this > other ? trueVal : falseVal);
			return yesno;
		}
	}

	/// <summary>
	/// Behaves exactly as IsGreater; it declares no members.
	/// </summary>
	class IsGreaterAlias : IsGreater {}

	class NewGuid2 : BaseFormatter, IFunction {
		public string GetNewGuidHelp(){
			string description = "<mirorel:info title='[rss:attr | guid([printslashes])]' desc='Returns a new GUID.  If true is specified as a parameter, the slashes will be included.'><ns prefix=Miscellaneous    name=http://www.formatlib.example/formatters/misc /><input name='printslashes' desc='The optional boolean value specifying whether to include slashes in the new GUID.' default='False'/><output desc='The new GUID.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			bool slashes = false;
			if(args != null && args.Length > 0){
				// The first parameter goes through ErrorContext.ToBool with false as its fallback.
				slashes = ErrorContext.ToBool(args[0], false);
			}

			// Guid.ToString() gives the 36-character form of five hex digit groups (8-4-4-4-12)
			// joined by hyphens.
			string newBbq=System.Guid.NewGuid().ToString();
			// Unless slashes is set, the hyphens are stripped, leaving 32 hex digits.
			if(!slashes){
				newBbq = newBbq.Replace("-","");
			}
			return newBbq;
		}
	}

	class MirorelScriptColorizer : ArgumentFormatter, IFunction {
		public string GetMirorelScriptColorizerHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "()]' desc='Colorizes MIRORELScript for easier viewing.'><ns prefix=HTML             name=http://www.formatlib.example/formatters/html /><output desc='The colorized HTML string.' /></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string working = info;
			// Regex.Replace hands every tag-shaped match to ReplaceTags and copies the text
			// between matches unchanged, so only tags are wrapped in spans.
			working = tagRegex.Replace(working, new MatchEvaluator(ReplaceTags));
			return working;
		}

		/// <summary>
		/// Hex colors keyed by token kind; ReplaceTags and ChangeArgs look them up by key, so a
		/// renamed key must be renamed there too, and a key that is not present returns null, which
		/// concatenates as nothing.
		/// </summary>
		private NameValueCollection colors;
		/// <summary>
		/// Set in the constructor, which must run before Evaluate; each instance builds its own
		/// regexes.
		/// </summary>
		private Regex tagRegex;
		private Regex attributeRegex;
		
		public MirorelScriptColorizer(){
			colors = new NameValueCollection();
			colors.Add("tag","#0000FF");
			colors.Add("element","#0000FF");
			colors.Add("args","#0000A0");
			colors.Add("arg value","#FF0080");
			colors.Add("comment","#008000");
			colors.Add("equals","#000000");
			// starttag is '<' followed by any slashes and question marks, element runs up to the
			// first whitespace, '?' or '>', and args takes the shortest run before an end made of
			// optional slashes, question marks and dashes then '>'. For "<a href='x'>" this gives
			// "<", "a", " href='x'" and ">".
			tagRegex = new Regex("(?<starttag></*\\?*)(?<element>[^\\s?>]+)(?<args>\\s*[^>]*?)(?<endtag>/*\\?*-*>)", RegexOptions.Singleline);
			attributeRegex = new Regex("=\\s*[\"|'].*?[\"|']", RegexOptions.Compiled | RegexOptions.Singleline);
		}

		private string ReplaceTags(Match m)
		{
			string value = "";
			string start = m.Groups["starttag"].Value;
			string elem = m.Groups["element"].Value;
			string args = m.Groups["args"].Value;
			string end = m.Groups["endtag"].Value;

			// A comment is recognized only when the element group is exactly "!--", which needs
			// whitespace after "<!--": "<!-- note -->" yields args " note " and renders as "&lt;--
			// note --&gt; " in the comment color, while "<!--note-->" captures "!--note--" as the
			// element and takes the tag branch.
			if(elem == "!--" && end == "-->") {
				value += @"<span style='color:" + colors["comment"]
					+ @"'>&lt;--"+args+"--&gt; </span>";
			} else {
				// Only the start and end delimiters are escaped to &lt; and &gt;; element and args
				// text is emitted as captured.
				value +=  @"<span style='color:" + colors["tag"]
					+ @"'>" + start.Replace("<","&lt;").Replace(">","&gt;") + @"</span>";
				value +=  @"<span style='color:" + colors["element"]
					+ @"'>" + elem + @"</span>";
				if(args != "") {
					// Attribute values inside args are recolored by ChangeArgs before the whole
					// args run is wrapped in the args color, giving nested spans.
					value += @"<span style='color:" + colors["args"] + @"'>" + attributeRegex.Replace(args,new MatchEvaluator(ChangeArgs)) +  @"</span>";
				}
				value +=  @"<span style='color:" + colors["tag"]
					+ @"'>" + end.Replace("<","&lt;").Replace(">","&gt;") + @"</span>";
			}
				
			return value;
		}

		private string ChangeArgs(Match m)
		{
			string value;

			value = @"<span style='color:" + colors["equals"] + @"'>=</span>" + 
				@"<span style='color:" + colors["arg value"] + @"'>" + m.Value.Substring(1) + @"</span>";
			return value;
		}
	}

	class KeywordHighlighter : ArgumentFormatter, IFunction {
		public string GetKeywordHighlighterHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "(keyword)]' desc='Highlights occurrences of the specified keyword for easier viewing.'><ns prefix=HTML             name=http://www.formatlib.example/formatters/html /><input name='keyword' desc='The keyword to highlight.' required='true'/><output desc='The highlighted HTML string.' /></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			if(args.Length < 1){
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set one parameter.");
			}

			String returnValue;
			// When the fY check holds for the keyword, info is returned untouched.
			if(ErrorContext.fY(args[0])){
				returnValue = info;
			} else {
				// The replacement inserts the keyword as the parameter spells it, so keyword "cat"
				// turns "Cat and cat" into two spans that both read "cat".
				String addition = "<span style='background-color:#FFFF00'>" + args[0] + "</span>";
				// Regex.Escape makes characters such as '.' match literally, and the \b word
				// boundaries keep "cat" from matching inside "concatenate".
				String regexString = (@"\b" + ErrorContext.aN(args[0]) + @"\b");
				returnValue = Regex.Replace(info, regexString, addition, RegexOptions.IgnoreCase);
			}
			return returnValue;
		}
	}
	
	class HtmlDecode : ArgumentFormatter, IFunction {
		public string GetHtmlDecodeHelp(){
			string description = "<mirorel:info title = '[rss:attr | htmldecode()]' desc='Converts the attribute value to an HTML-decoded string.'><ns prefix=HTML             name=http://www.formatlib.example/formatters/html /><output desc='The result of HTML decoding.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string devalue;
			if(ErrorContext.fY(info)) {
				devalue = "";
			} else {
				// ErrorContext.fo is HttpUtility.HtmlDecode, so "&lt;b&gt; &amp;" becomes "<b> &".
				devalue = ErrorContext.fo(info);
			}
			return devalue;
		}
	}
		
	class HtmlEncode : ArgumentFormatter, IFunction {
		public string GetHtmlEncodeHelp(){
			string description = "<mirorel:info title = '[rss:attr | htmlencode([escapespaces])]' desc='Converts the attribute value to an HTML-encoded string.'><ns prefix=HTML             name=http://www.formatlib.example/formatters/html /><input name='escapespaces' desc='The optional boolean value specifying whether or not to encode spaces in the value. The default value is false.'/><output desc='The result of HTML encoding.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string encval;
			if(ErrorContext.fY(info)) {
				encval = "";
			} else if(args != null && args.Length > 0){
				// Only a first parameter equal to "true" in any letter case enables space
				// escaping; "yes" or "1" leave spaces alone. With it "a b<c" becomes
				// "a&nbsp;b&lt;c": KI encodes first and replaces spaces afterwards, so the
				// ampersand of &nbsp; is not itself encoded.
				encval = ErrorContext.KI(info, args[0].ToLower().Equals("true"));
			} else {
				encval = ErrorContext.KI(info, false);
			}
			return encval;
		}
	}

	/// <summary>
	/// Derives from EqualsFormatter and adds no members.
	/// </summary>
	class ExplodeAlias : EqualsFormatter {}

	class IfMatches : ArgumentFormatter, IFunction {
		public string GetIfMatchesHelp(){
			string description = "<mirorel:info title='[rss:attr | ifmatches(value[, ifmatch][, ifnotmatch])]' desc='Returns true (or ifmatch) if the attribute value matches the first parameter, otherwise false (or ifnotmatch).'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='value'      desc='The value that will be compared with the attribute value.' required='true' /><input name='ifmatch'    desc='The optional value returned if the attribute value matches the parameter value.' default='true'  /><input name='ifnotmatch' desc='The optional value returned if the attribute value does not match the parameter value.' default='false' /><output desc='The result of the match.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string trueVal = "true";
			string falseVal = "false";
			if(args.Length < 1){
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set at least one parameter.");
			}
			if(args.Length > 1){
				trueVal = args[1];
			}
			if(args.Length > 2){
				falseVal = args[2];
			}
			// The outcome of LikeMatcher.C on info and the first parameter chooses between the
			// second parameter and the third.
			string isThis = (LikeMatcher.C(info, args[0]) == true ? trueVal : falseVal);
			return isThis;
		}
	}

	class IfBoolean : BaseFormatter, IFunction {
		public string GetIfBooleanHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([iftrue][, iffalse])]' desc='Checks the attribute value and returns true (or iftrue) if true and false (or iffalse) if false.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='iftrue' desc='The optional value returned if the attribute value is true.' default= 'true' /><input name='iffalse' desc='The optional value returned if the attribute value is false.' default= 'false' /><output desc='The string true/false or iftrue/iffalse as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string trueVal = "true";
			string falseVal = "false";
			// Here the first parameter is the result for true, not a value to compare as in
			// IfMatches.
			if(args.Length > 0){
				trueVal = args[0];
			}
			if(args.Length > 1){
				falseVal = args[1];
			}
			try {
				// ErrorContext.ToBool gets false as its fallback, and if it throws anyway the
				// catch still returns the false result; args must be non-null, since its Length is
				// read before the try.
				string converted = (ErrorContext.ToBool(info, false) == true ? trueVal : falseVal);
				return converted;
			} catch(Exception) {
				return falseVal;
			}
		}
	}

	class Implode : IFunction {
		public string GetImplodeHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([separator])]' desc='Implodes multiple values to a string separated by a separator.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='separator' desc='The optional separator.' default=' ' /><output desc='All the values of the attribute concatenated using the separator.'/>.'</mirorel:info>";
			return description;
		}

		public string BuildImplode(string[] info, string[] args){
			string separator = " ";
			string result = "";
			// A null array is an error, but an empty one gives an empty string.
			if(info == null){
				throw new ApiException(ErrorContext.GetFunctionName(this), "The attribute must exist for it to be exploded.");
			}
			if(args != null && args.Length > 0){
				separator = args[0];
			}
			// The separator goes before every item except the first, so ["a","b","c"] with "-"
			// gives "a-b-c" and a single item comes back alone; a null item adds nothing but still
			// gets its separator.
			for(int i = 0;i < info.Length;i++){
				if(i != 0){
					result += separator;
				}
				result += info[i];
			}
			return result;
		}
	}

	class InsertString : ArgumentFormatter, IFunction {
		public string GetInsertStringHelp(){
			string description = "<mirorel:info title='[rss:attr | insert(integer_index, string)]' desc='Inserts the specified string at the specified index.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='index' desc='The zero-based index of the position in the original value where the new string should be inserted.' required='true' /><input name='string' desc='The string to insert into the original value.' required='true' /><output desc='The updated string.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			// Both the index and the string to insert are required.
			if(args.Length < 2){
				throw new ApiException(ErrorContext.GetFunctionName(this), "Not enough arguments.");
			}
			// The index comes from ErrorContext.ToInt with fallback 0 and is clamped to [0,
			// info.Length] before info is split there; on "abc" an index of 9 becomes 3 and -5
			// becomes 0.
			int i = ErrorContext.ToInt(args[0],0);
			i = Math.Max(i, 0);
			i = Math.Min(i, info.Length);
			string val = args[1];
			string accum = StringHelper.Substring(info,0,i) + val + StringHelper.SubstringFrom(info,i);
			return accum;
		}
	}

	class IfAlpha : ArgumentFormatter, IFunction {
		public string GetIfAlphaHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([ifalpha][, ifnotalpha])]' desc='Returns true (or ifalpha) if all characters in the attribute value are alphabetic and there is at least one character, false (or ifnotalpha) otherwise.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='ifalpha' desc='The optional value returned if the attribute value is alphabetic.' default= 'true' /><input name='ifnotalpha' desc='The optional value returned if the attribute value is not alphabetic.' default= 'false' /><output desc='The string true/false or ifalpha/ifnotalpha as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string trueVal = args != null && args.Length > 0 ? args[0] : "true";
			string falseVal = args != null && args.Length > 1 ? args[1] : "false";
			// When the fY check holds for info, the false result is returned before any character
			// is looked at.
			if(ErrorContext.fY(info)) {
				return falseVal;
			}
			// Char.IsLetter accepts any Unicode letter, so "café" passes, while "abc1" or "a b"
			// returns the false result at the first non-letter.
			for(int i = 0; i < info.Length; ++i) {
				char ch = info[i];
				if(!Char.IsLetter(ch)) {
					return falseVal;
				}
			}
			return trueVal;
		}
	}

	/// <summary>
	/// Behaves exactly as IfAlpha; it declares no members.
	/// </summary>
	class IfAlphaAlias : IfAlpha {}
	
	class IfAlphaNumeric : ArgumentFormatter, IFunction {
		public string GetIfAlphaNumericHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([ifalphanum][, ifnotalphanum]) ]' desc='Returns true (or ifalphanum) if all characters in the attribute value are alphanumeric and there is at least one character, false (or ifnotalphanum) otherwise.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='ifalphanum' desc='The optional value returned if the attribute value contains only alphabetic or numeric characters.' default= 'true' /><input name='ifnotalphanum' desc='The optional value returned if the attribute value contains nonalphabetic or nonnumeric characters.' default= 'false' /><output desc='The string true/false or ifalphanum/ifnotalphanum as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string trueVal = args != null && args.Length > 0 ? args[0] : "true";
			string falseVal = args != null && args.Length > 1 ? args[1] : "false";
			if(ErrorContext.fY(info)) {
				return falseVal;
			}
			for(int i = 0; i < info.Length; ++i) {
				char ch = info[i];
				// Char.IsLetterOrDigit: "abc123" passes and "abc-123" fails at the dash; letters
				// and decimal digits of any Unicode script count.
				if(!Char.IsLetterOrDigit(ch)) {
					return falseVal;
				}
			}
			return trueVal;
		}
	}		

	/// <summary>
	/// Behaves exactly as IfAlphaNumeric; it declares no members.
	/// </summary>
	class IfAlphaNumericAlias : IfAlphaNumeric {}

	class IsBetween : ArgumentFormatter, IFunction {
		public string GetIsBetweenHelp(){
			string description = "<mirorel:info title='[rss:attr | isbetween(integer_lowvalue, integer_highvalue[, ifbetween][, ifnotbetween])]' desc='Returns true (or ifbetween) if the attribute value is greater than or equal to the first parameter value and less than or equal to the second parameter value, false (or ifnotbetween) otherwise.'><ns prefix=Math             name=http://www.formatlib.example/formatters/math /><input name='lowvalue' desc='The lower bound of the range to check.' required='true' /><input name='highvalue' desc='The higher bound of the range to check.' required='true' /><input name='ifbetween'    desc='The optional value returned if the attribute value is greater than or equal to the first parameter value and less than or equal to the second parameter value.' default='true'  /><input name='ifnotbetween' desc='The optional value returned if the attribute value is less than the first parameter value or greater than the second parameter value.' default='false' /><output desc='The string true/false or ifbetween/ifnotbetween as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			if(args.Length < 2){
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set two parameters.");
			}
			// All three numbers come from ErrorContext.YU with 0d as fallback.
			double cur = ErrorContext.YU(info,0d);
			double low = ErrorContext.YU(args[0],0d);
			double high = ErrorContext.YU(args[1],0d);
			string trueVal = null, falseVal = null;
			trueVal = (args != null && args.Length > 2 ? args[2] : "true");
			falseVal = (args != null && args.Length > 3 ? args[3] : "false");

			// Inclusive at both ends, so with bounds 1 and 5 the values 1 and 5 both give the true
			// result; the bounds are not reordered, so a low above high gives the false result for
			// every value.
			string isThis = (cur >= low && cur <= high ? trueVal : falseVal);
			return isThis;
		}
	}

	class IsChildPath : ArgumentFormatter, IFunction {
		public string GetIsChildPathHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "(path[, ifchild][, ifnotchild])]' desc='Returns true (or ifchild) if the parameter value is a child of the path represented by the attribute value, false (or ifnotchild) otherwise.'><ns prefix='Path'           name='http://www.formatlib.example/formatters/path' /><input name='path' desc='The path to compare with the path represented by the attribute value.' required='true' /><input name='ifchild'    desc='The optional value returned if the parameter value is a child of the path represented by the attribute value.' default='true'  /><input name='ifnotchild' desc='The optional value returned if the parameter value is not a child of the path represented by the attribute value.' default='false' /><output desc='The string true/false or ifchild/ifnotchild as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			if(args.Length < 1){
				throw new ApiException(ErrorContext.GetFunctionName(this), "You must set one parameter.");
			}

			// Both paths are taken in full form by FilePath.A (Path.GetFullPath), so relative
			// inputs resolve against the current directory before the comparison.
			FilePath cur = new FilePath(info);
			FilePath other = new FilePath(args[0]);

			bool lessthan = false;
			try{
				// True when info's full path begins, as case-sensitive text, with the parameter's
				// full path; any exception, such as GetFullPath rejecting an empty path, makes the
				// outcome false.
				lessthan = cur.A().StartsWith(other.A());
			}catch(Exception){
				lessthan = false;
			}
		
			string trueVal = args != null && args.Length > 1 ? args[1] : "true";
			string falseVal = args != null && args.Length > 2 ? args[2] : "false";

			string ret = (lessthan ? trueVal : falseVal);
			return ret;
		}
	}

	class IfDigits : ArgumentFormatter, IFunction {
		public string GetIfDigitsHelp(){
			string description = "<mirorel:info title='[rss:attr | " + ErrorContext.GetFunctionName(this) + "([ifnum][, ifnotnum])]' desc='Returns true (or ifnum) if all characters in the attribute value are digits and there is at least one character, false (or ifnotnum) otherwise.'><ns prefix=String         name=http://www.formatlib.example/formatters/string /><input name='ifnum' desc='The optional value returned if the attribute value is numeric.' default= 'true' /><input name='ifnotnum' desc='The optional value returned if the attribute value is not numeric.' default= 'false' /><output desc='The string true/false or ifnum/ifnotnum as described.'/></mirorel:info>";
			return description;
		}

		public override string Evaluate(string info, string[] args){
			string trueVal = args != null && args.Length > 0 ? args[0] : "true";
			string falseVal = args != null && args.Length > 1 ? args[1] : "false";
			if(ErrorContext.fY(info)) {
				return falseVal;
			}
			for(int i = 0; i < info.Length; ++i) {
				char ch = info[i];
				// Char.IsDigit accepts any Unicode decimal digit and nothing else, so "123" passes
				// while "-1" and "1.5" fail at the sign or the decimal point.
				if(!Char.IsDigit(ch)) {
					return falseVal;
				}
			}
			return trueVal;
		}
	}

	/// <summary>
	/// Behaves exactly as IfDigits; it declares no members.
	/// </summary>
	class IfDigitsAlias : IfDigits {}
}

/*
 * Gathers error codes, error messages and retry-rule matches from a response delivered as
 * path/value pairs, then turns them into one ApiException. The constructor reads the path settings
 * from the request context and computes a prefix shared by the message and code paths. MarkMatched
 * turns collection on, and ProcessResponse passes each value to ProcessValue while collection is
 * on, turning it off again at the shared-prefix path. BuildResult is called afterwards: a matched
 * retry rule takes precedence, then the joined messages, and otherwise it returns null.
 */
using System;
using System.Collections.Generic;


namespace GoogleSheets
{
  using System.Linq;
  
  internal class ErrorResponseParser : ErrorHandlerBase
  {
    /// <summary> * Stores the reference to Throttling Instruction.
    /// </summary>
    private NotFoundError matchedRule = null;

    /// <summary> * Boolean to indicate throttling pattern found.
    /// </summary>
    private bool matching = false;

    /// <summary> * List of all Error Codes.
    /// </summary>
    private GrowableList<string> errorCodes = null;

    /// <summary>
    /// Created only when the first non-empty value arrives at a message path, so BuildResult treats
    /// null as "no error text found".
    /// </summary>
    private GrowableList<string> errorMessages = null;

    /// <summary>
    /// Starts empty so that Contains in ProcessValue needs no null check; ParseSettings replaces it
    /// when the settings list code paths.
    /// </summary>
    protected internal GrowableList<string> CodePaths = new GrowableList<string>();

    /// <summary> * List of all Error Message Paths to extract error.
    /// </summary>
    protected internal GrowableList<string> MessagePaths = new GrowableList<string>();

    /// <summary> * List of all Throttling Patterns to look for.
    /// </summary>
    protected internal GrowableList<string> RetryPaths = null;

		/// <summary>
		/// Used as the exception code when no value was collected at any code path.
		/// </summary>
		protected internal static readonly string DefaultErrorCode="500";

		/// <summary>
		/// Stays null unless at least one message path is configured, and then MarkMatched accepts
		/// any path.
		/// </summary>
		private string commonPath;

		/// <summary>
		/// Kept in the same order as RetryPaths, so an index found in one list selects the matching
		/// entry in the other.
		/// </summary>
		protected internal GrowableList<NotFoundError> RetryRules;
		public ErrorResponseParser(IRequestContext context) {
			this.ParseSettings(context);
		}

    /// <summary> * Returns the error built from the parsed response.
    /// </summary>
    public ApiException BuildResult()
    {
      if (null != matchedRule)
        return matchedRule;
      ApiException a = null;
      if (null != errorMessages)
      {
        string code = ErrorResponseParser.DefaultErrorCode;
        TextBuilder builder = new TextBuilder();
        if(null != errorCodes){
			// The exception takes the first collected code, while each message is tagged with the
			// code at its own index.
			code = errorCodes.K(0);
			int count = errorMessages.m();
			for (int i = 0; i < count; i++) {
				string errorCode = errorCodes.K(i);
				string message = errorMessages.K(i);
				// For example, codes "403","404" with messages "Denied","Missing." give "[403]
				// Denied. [404] Missing. ". A period is added only where one is missing.
				builder.Append("[" + errorCode + "] " + message + ((message.EndsWith(".")) ? " " : ". "));
			}
        }
		else {
			foreach (string message in this.errorMessages) {
				builder.Append(message + ((message.EndsWith(".")) ? " " : ". "));
			}
		}
        a = new ApiException(code, builder.ToString());
      }
      return a;
    }

    /// <summary> * This method checks if a throttling pattern is as per previous filtering.
    /// </summary>
    public void MarkMatched(TextBuilder path)
    {
      // Collection switches on when it is not already on and the path equals commonPath, or when
      // there is no commonPath.
      if (!(this.matching || (null != commonPath && !path.ToString().Equals(commonPath))))
      {
        this.matching = true;
      }
    }

    /// <summary> * This method retrieves the settings according to the ThrottlingPattern.
    /// </summary>
    public void ProcessResponse(TextBuilder path, string value)
    {
	  if(this.matching){
		string currentPath = path.ToString();
		this.ProcessValue(currentPath, value);
	    // Leaving the common-prefix element closes the current error block, so values outside it
	    // are ignored until MarkMatched fires again.
	    if(null != commonPath && currentPath.Equals(commonPath)){
		  this.matching = false;
		}
	  }
    }

    /// <summary>
    /// A single path can feed a retry rule, a code and a message at once. Empty values are skipped
    /// for codes and messages but still checked against retry rules.
    /// </summary>
    private void ProcessValue(string path, string value)
    {
      if (null != RetryPaths && RetryPaths.Contains(path))
      {
        NotFoundError rule = this.RetryRules.K(this.RetryPaths.IndexOf(path));
        // A "CONTAINS" rule matches on a substring, and any other rule needs exact equality. A
        // later match overwrites an earlier one.
        if (ErrorContext.EqualsIC(rule.h(), "CONTAINS"))
        {
          if (-1 < value.IndexOf(rule.E()))
          {
            matchedRule = rule;
          }
        }
        else if (value.Equals(rule.E()))
        {
          matchedRule = rule;
        }
      }
      if (0 < value.Length && this.CodePaths.Contains(path))
      {
        if (null == this.errorCodes)
          this.errorCodes = new GrowableList<string>();
        errorCodes.Add(ErrorContext.fT(value));
      }
      if (0 < value.Length && this.MessagePaths.Contains(path))
      {
        if (null == this.errorMessages)
          this.errorMessages = new GrowableList<string>();
        this.errorMessages.Add(ErrorContext.fT(value));
      }
    }

    /// <summary> * Parse out Error and Retry Parameters from the RowBlock Element.
    /// @param context  
    /// </summary>
    private void ParseSettings(IRequestContext context)
    {
      Item settings = context.GetInputItem();
      if (0 < settings.GetValueCount("errormessagepath")) {
		  this.MessagePaths = new GrowableList<string>();
		for (int i = 0; i < settings.GetValueCount("errormessagepath"); i++) {
			string path = settings.GetEntry("errormessagepath", i);
			this.MessagePaths.Add(path);
		}

      }
      if (0 < settings.GetValueCount("errorcodepath")) {
		  this.CodePaths = new GrowableList<string>();
		for (int i = 0; i < settings.GetValueCount("errorcodepath"); i++) {
			this.CodePaths.Add(settings.GetEntry("errorcodepath", i));
		}
      }
      // This reduces to "at least one message path", so code paths alone never set commonPath.
      if (0 < this.MessagePaths.m() && 0 < this.CodePaths.m() || 0 < this.MessagePaths.m()) {
		commonPath = ErrorResponseParser.GetCommonPrefix(null, this.MessagePaths);
		commonPath = ErrorResponseParser.GetCommonPrefix(commonPath, this.CodePaths);
      }
      // Retry rules are built only when every retry path has a paired retry value.
      if (0 < settings.GetValueCount("errorretrypath") && settings.GetValueCount("errorretrypath") == settings.GetValueCount("errorretryvalue")) {
		  string match = "EQUALS";
		  if (!ErrorContext.fY(settings.GetEntry("retrymatch")) && ErrorContext.EqualsIC(settings.GetEntry("retrymatch"), "CONTAINS")) {
			  match = "CONTAINS";
		  }
		  this.RetryRules = new GrowableList<NotFoundError>();
		  this.RetryPaths = new GrowableList<string>();
		for (int i = 0; i < settings.GetValueCount("errorretrypath"); i++) {
			NotFoundError rule = new NotFoundError("");
			rule.u(settings.GetEntry("errorretrypath", i));
			rule.y(settings.GetEntry("errorretryvalue", i));
			if (settings.GetValueCount("errormaxreqretries") > i) {
				rule.s(ErrorContext.ToInt(settings.GetEntry("errormaxreqretries"), -1));
			}
			if (settings.GetValueCount("errorretrywaittime") > i) {
				rule.F(ErrorContext.ToInt(settings.GetEntry("errorretrywaittime"), -1));
			}
			rule.B(match);
			this.RetryPaths.Add(rule.h());
			this.RetryRules.Add(rule);
		}
      }
    }

    /// <summary> * Method to get the Common string amongst all paths.
    /// @param initialValue
    /// @param paths
    /// @return  
    /// </summary>
    private static string GetCommonPrefix(string initialValue, GrowableList<string> paths)
    {
      // The prefix is cut at the first differing character within the shorter length. For example,
      // "/err/msg" and "/err/code" give "/err/".
      foreach (string path in paths) {
		  if (null == initialValue) {
			  initialValue = path;
		  } else {
			  int length = (initialValue.Length < path.Length) ? initialValue.Length : path.Length;
			  for (int i = 0; i < length; i++) {
				  if (!(initialValue[i] == path[i])) {
					  initialValue = StringHelper.Substring(initialValue, 0, i);
					  break;
				  }
			  }
		  }
      }

      if (ErrorContext.aM(initialValue, "/", true))
      {
        // Drops the final character when the check above passes.
        initialValue = StringHelper.Substring(initialValue, 0, initialValue.Length - 1);
      }
      return initialValue;
    }
  }
}

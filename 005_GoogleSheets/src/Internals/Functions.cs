using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// A function of the part's function and formatter library (UPPER, TRIM, DATEADD ...). The
	/// classes name their own help and evaluation methods, so the interface only marks them.
	/// </summary>
	internal interface IFunction {
	}

	/// <summary>The base of the library's SQL functions: Evaluate takes the arguments as text and gives the result as text.</summary>
	internal abstract class FunctionBase {
		public abstract string Evaluate(string[] args);
	}

	/// <summary>The errors of the library's functions.</summary>
	internal static class FunctionErrors {
		public static ApiException CreateException(string function, string format, params object[] args) {
			return new ApiException(function, MessageFormatter.Format(format, args));
		}
		public static string B(string message) { return message; }
	}

	/// <summary>Reads a function's number argument (TryParseDouble, in the invariant culture) and refuses one that is no number.</summary>
	internal static class NumericParser {
		public static bool TryParseDouble(string text, double[] value) {
			return text != null && double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out value[0]);
		}

		public static void ReportInvalidArgument(string function, string argument) {
			throw FunctionErrors.CreateException(function, "The argument [{0}] is not a number.", argument);
		}
	}
}

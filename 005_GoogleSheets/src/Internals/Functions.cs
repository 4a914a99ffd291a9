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
}

/*
 * Evaluates YEAR by converting its argument with ToNumber, defaulting to a new DateTimeParser, and
 * returning that value's e() result.
 */
using System;

namespace SharePointProvider {
	internal class YearFunction : FunctionBase {
		public YearFunction() : base("YEAR", 12, 1, 1) {
		}
		
		override public System.Object Evaluate(System.Object[] objResults) {
			this.G(objResults);
			DateTimeParser date = FunctionBase.X.ToNumber(objResults[0], new DateTimeParser());
			object year = date.e();
			return year;
		}
	}
}

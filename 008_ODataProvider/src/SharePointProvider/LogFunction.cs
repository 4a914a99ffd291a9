/*
 * Implements LOG. It converts the value, and an optional base, through NumberParser.h, then
 * returns the quotient of their natural logarithms as text.
 */
using System;

namespace SharePointProvider {
	class LogFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LOG ( float_expression [, base ] )' desc='Returns the natural logarithm of the specified float expression.'><ns prefix=SqlMath        name=http://www.formatters.example/formatters/string /><input name='float_expression' desc='The float expression.' required='true' /><input name='base' desc='The optional integer argument that sets the base for the logarithm.'/><output desc='The natural logarithm.' xs:type='double'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			if(argv.Length < 1) {
				throw FunctionErrors.g("LOG", "At least one parameter is required.", new object[0]);
			}
			double[] value = new double[1];
			if(!NumberParser.h(argv[0], value)) {
				NumberParser.G("LOG", argv[0]);
			}
			double num = value[0];
			// The base defaults to e, so LOG(x) is ln x. With a base, LOG(8, 2) is ln 8 / ln 2 =
			// 3.
			double base_ = Math.E;
			if(argv.Length > 1) {
				// The same buffer is reused for the base, which is why num is copied out of it
				// first.
				if(!NumberParser.h(argv[1], value)) {
					NumberParser.G("LOG", argv[1]);
				}
				base_ = value[0];
			}
			// A base of 1 divides by ln 1 = 0, so the text is Infinity or NaN rather than an
			// error.
			String ret = "" + (Math.Log(num) / Math.Log(base_));
			return ret;
		}

	}
}

/*
 * Implements LOG10. NumberParser.h fills a one-element buffer from the first argument, and
 * Math.Log10 of that value is returned as text.
 */
using System;

namespace SharePointProvider {
	class Log10Function : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LOG10 ( float_expression )' desc='Returns the base-10 logarithm of the specified float expression.'><ns prefix=SqlMath        name=http://www.formatters.example/formatters/string /><input name='float_expression' desc='The expression of type float.' required='true' /><output desc='The base 10 logarithm of the specified float expression.' xs:type='double'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			// Only a missing argument is rejected; any extra arguments are ignored.
			if(argv.Length < 1) {
				throw FunctionErrors.g("LOG10", "You must set one parameter.", new object[0]);
			}
			double[] value = new double[1];
			// When the conversion fails, NumberParser.G is called with the function name and the
			// raw text.
			if(!NumberParser.h(argv[0], value)) {
				NumberParser.G("LOG10", argv[0]);
			}
			// Math.Log10 returns -Infinity for 0 and NaN for negative input, and those values are
			// returned as text.
			String ret = "" + Math.Log10(value[0]);
			return ret;
		}

	}
}

/*
 * Implements ISNULL over strings: it returns the first argument unless that argument is null or
 * empty, and in that case returns the second argument unchanged.
 */
using System;

namespace SharePointProvider {
	class IsNullFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='ISNULL ( check_expression , replacement_value )' desc='Replaces null with the specified replacement value.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='check_expression' desc='The expression to be checked for null.' required='true' /><input name='replacement_value' desc='The expression to be returned if check_expression is null.' required='true' /><output desc='Returns the value of check_expression if it is not null; otherwise, replacement_value is returned.'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			String ret;
			// Exactly two arguments are required. The replacement value is not checked, so a null
			// replacement is returned as null.
			if(argv.Length != 2) {
				throw FunctionErrors.g("isnull", "Two parameters are required.", new object[0]);
			}
			// An empty string counts as null here, so ISNULL('', 'x') yields 'x'.
			if (argv[0] != null && argv[0].Length > 0) {
				ret = argv[0];
			} else
				ret = argv[1];
			return ret;
		}

	}
}

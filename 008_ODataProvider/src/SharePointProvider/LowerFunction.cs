/*
 * Implements LOWER by returning its single argument lower-cased with the culture-sensitive
 * ToLower. A null argument returns null.
 */
using System;

namespace SharePointProvider {
	class LowerFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LOWER ( character_expression )' desc='Returns the character expression with the uppercase character data converted to lowercase.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='character_expression' desc='The character expression.' required='true' /><output desc='The string in lowercase.'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			String ret;
			// Exactly one argument is accepted; any other count throws.
			if(argv.Length != 1) {
				throw FunctionErrors.g("lower", "You must set one parameter.", new object[0]);
			}
			if (argv[0] == null) {
				ret = null;
			} else
				ret = argv[0].ToLower();
			return ret;
		}

	}
}

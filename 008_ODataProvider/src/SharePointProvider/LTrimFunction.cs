/*
 * Implements LTRIM by passing its single argument and an empty extra-argument array to a static
 * StringTrimHelper. It returns whatever that helper's Ed produces.
 */
using System;

namespace SharePointProvider {
	class LTrimFunction : SqlTextBuilder, IScalarFunction {

		/// <summary>
		/// One helper instance is shared by every LTrimFunction instance.
		/// </summary>
		private static StringTrimHelper trimHelper = new StringTrimHelper();

		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LTRIM(character_expression)' desc='Returns the character expression with leading blanks removed.'><ns prefix=String         name=http://www.formatters.example/formatters/string /><input name='character_expression' desc='The character expression.' req='true'/><output desc='The character expression with leading blanks removed.'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			// Exactly one argument is accepted. The argument is not checked for null and goes
			// straight to the helper.
			if(length != 1) {
				throw FunctionErrors.g(CamlHelpers.Yw(this), "You must set one parameter.", new object[0]);
			}
			String ret = trimHelper.Ed(argv[0], new string[0]);
			return ret;
		}
	}
}

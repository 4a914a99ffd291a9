/*
 * Implements LEN by passing its single argument and an empty extra-argument array to a static
 * StringLengthHelper. It returns whatever that helper's Ed produces.
 */
using System;

namespace SharePointProvider {
	class LengthFunction : SqlTextBuilder, IScalarFunction {

		/// <summary>
		/// One helper instance is shared by every LengthFunction instance.
		/// </summary>
		private static StringLengthHelper lengthHelper = new StringLengthHelper();

		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LEN(string_expression)' desc='Returns the number of characters of the specified string expression.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='string_expression' desc='The string expression.' req='true'/><output desc='The number of characters of the specified string expression.' xs:type='int'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			// Exactly one argument is accepted. It is passed to the helper without a null check.
			if(length != 1) {
				throw FunctionErrors.g(CamlHelpers.Yw(this), "You must set one parameter.", new object[0]);
			}
			String ret = lengthHelper.Ed(argv[0], new string[0]);
			return ret;
		}
	}
}

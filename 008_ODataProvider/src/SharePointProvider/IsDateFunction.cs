/*
 * Implements ISDATE over string arguments. It returns the text "1" when the date-parsing call on
 * the first argument finishes without throwing, and "0" otherwise. When a second argument is
 * present and not empty, it is passed to the parser as the format.
 */
using System;

namespace SharePointProvider {
	class IsDateFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='ISDATE(date, [date_format])' desc='Returns 1 if the value is a valid date, time, or datetime value; otherwise, 0.'><ns prefix=SqlDate         name=http://www.formatters.example/formatters/string /><input name='date' desc='The datetime string.' req='true'/><input name='date_format' desc='The optional datetime format.' /><output desc='Returns 1 if the value is a valid date. Otherwise, 0.' xs:type='int'/></mirorel:info>";
			return sBI;
		}

		/// <summary>
		/// Accepts one or two arguments; any other count throws. A null or empty value gives "0"
		/// without calling the parser.
		/// </summary>
		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g(CamlHelpers.Yw(this), "At least one parameter is required.", new object[0]);
			}
			if(length > 2) {
				throw FunctionErrors.g(CamlHelpers.Yw(this), "You must set two parameters.", new object[0]);
			}
			String dateVal = argv[0];
			String format = "";
			if(length > 1)
				format = argv[1];

			if(dateVal == null || dateVal.Length <= 0) {
				return "0";
			}
			String ret = "0";
			// The result of the parse is discarded, and any exception is caught and becomes "0".
			try {
				// A null or empty format uses the one-argument parse, so ISDATE(x, '') behaves
				// like ISDATE(x).
				if(format != null && format.Length > 0) {
					DateTimeParser.a(dateVal, format);
				} else {
					DateTimeParser.n(dateVal);
				}
				ret = "1";
			} catch(Exception) {
				ret = "0";
			}
			return ret;
		}
	}
}

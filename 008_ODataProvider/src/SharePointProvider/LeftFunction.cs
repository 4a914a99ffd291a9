/*
 * Implements LEFT by calling SplitHelper.k from position 0 to the smaller of the requested count
 * and the string's length. For example, LEFT('abc', 5) passes 0 and 3.
 */
using System;

namespace SharePointProvider {
	class LeftFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='LEFT ( character_expression , integer_expression )' desc='Returns the specified number of characters counting from the left of the specified string.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='character_expression' desc='The character expression.' required='true' /><input name='integer_expression' desc='The positive integer that specifies how many characters will be returned counting from the left of character_expression.' required='true' /><output desc='The substring.'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			if(argv.Length != 2) {
				throw FunctionErrors.g("left", "Two parameters are required.", new object[0]);
			}
			// A null string returns null before the count is parsed, so a non-numeric count is not
			// reported in that case.
			if(argv[0] == null) {
				return null;
			}
			String chars = argv[0];
			// -1 marks a failed parse, so a non-numeric count and a negative count both reach the
			// same error. A count of 0 is accepted.
			int count = -1;
			try {
				count = (Int32.Parse(argv[1]));
			} catch(Exception) {
			}
			if(count < 0) {
				throw FunctionErrors.g("left", "The count value requires a positive number.", new object[0]);
			}
			String result = SplitHelper.k(chars, 0, Math.Min(chars.Length, count));
			return result;
		}

	}
}

/*
 * Counts the non-null entries that JsonSumFunction.SelectPathValues selects from a JSON document
 * and returns that count through CamlHelpers.kx.
 */
using System;

namespace SharePointProvider {
	class JsonCountFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_COUNT(json, jsonpath)' desc='Returns the number of occurrences in json according to the JSONPath expression. Return value is numeric or null.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to compute.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes, [x], [2..], [..8] or [1..12] are accepted.'/><output desc='Returns the number of occurrences in json according to the JSONPath expression. Return value is numeric or null.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g("JSON_COUNT", "You must set at least one parameter.", new object[0]);
			}
			// A null JSON argument returns null, not a count of zero.
			if(argv[0] == null) {
				return null;
			}

			ValueList arrayValues = JsonSumFunction.SelectPathValues(argv);

			int count = 0;
			// Indices whose item path resolved to no node appear as null in the list and are
			// skipped. The count can therefore be lower than the number of indices in the range.
			foreach(Object o in arrayValues) {
				if(o != null) {
					count++;
				}
			}
			return CamlHelpers.kx(count);
		}

	}
}

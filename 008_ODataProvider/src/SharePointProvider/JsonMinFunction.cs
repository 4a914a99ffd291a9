/*
 * Returns the smallest number among the entries that JsonSumFunction.SelectPathValues selects from
 * a JSON document. Each entry is converted through CamlHelpers.C, and the result is returned
 * through CamlHelpers.kB.
 */
using System;

namespace SharePointProvider {
	class JsonMinFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_MIN(json, jsonpath)' desc='Get the minimum value in json according to the JSONPath expression. Return value is numeric or null.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to compute.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes, [x], [2..], [..8] or [1..12] are accepted.'/><output desc='Get the minimum value in json according to the JSONPath expression. Return value is numeric or null.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g("JSON_MIN", "You must set at least one parameter.", new object[0]);
			}
			// A null JSON argument returns null before any selection takes place.
			if(argv[0] == null) {
				return null;
			}

			ValueList arrayValues = JsonSumFunction.SelectPathValues(argv);

			// Starting at double.MaxValue; an empty selection returns null rather
			// than 0.
			double ret = double.MaxValue;
			// found, not the value of ret, decides whether a number is returned.
			bool found = false;
			foreach(Object o in arrayValues) {
				String val = (String) o;
				if(!CamlHelpers.kn(val)) {
					try {
						double num = CamlHelpers.C(val, 0.0);
						// found is set before the comparison, so a selection whose only value
						// equals double.MaxValue still returns that number.
						found = true;
						if(num < ret) {
							ret = num;
						}
					} catch(Exception) {
						// A value whose conversion throws ends the whole call with
						// ActivityException.
						throw new ActivityException("The value " + o + " is not a numeric.");
					}
				}
			}

			if(!found) {
				return null;
			}
			return CamlHelpers.kB(ret);
		}

	}
}

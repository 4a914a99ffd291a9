/*
 * Returns the largest number among the entries that JsonSumFunction.SelectPathValues selects from
 * a JSON document. Each entry is converted through CamlHelpers.C, and the result is returned
 * through CamlHelpers.kB.
 */
using System;

namespace SharePointProvider {
	class JsonMaxFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_MAX(json, jsonpath)' desc='Get the maximum value in json according to the JSONPath expression. Return value is numeric or null.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to compute.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes, [x], [2..], [..8] or [1..12] are accepted.'/><output desc='Get the maximum value in json according to the JSONPath expression. Return value is numeric or null.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g("JSON_MAX", "You must set at least one parameter.", new object[0]);
			}
			// A null JSON argument returns null before any selection takes place.
			if(argv[0] == null) {
				return null;
			}

			ValueList arrayValues = JsonSumFunction.SelectPathValues(argv);

			double ret = 0;
			// found makes the first converted value the starting maximum. For example, "-5" and
			// "-2" give -2 instead of the initial 0.
			bool found = false;
			foreach(Object o in arrayValues) {
				String val = (String)o;
				// Entries for which CamlHelpers.kn is true are skipped.
				if(!CamlHelpers.kn(val)) {
					try {
						double num = CamlHelpers.C(val, 0.0);
						if(!found || num > ret) {
							ret = num;
							found = true;
						}
					} catch(Exception) {
						// A value whose conversion throws ends the whole call instead of being
						// skipped.
						throw new ActivityException("The value " + o + " is not a numeric.");
					}
				}
			}
			// When no entry was converted, found stays false and the initial 0 is what is
			// returned.
			return CamlHelpers.kB(ret);
		}

	}
}

/*
 * Averages the entries that JsonSumFunction.SelectPathValues selects from a JSON document. It adds
 * up each non-null entry through CamlHelpers.C, divides the total by the number of entries added,
 * and returns the quotient through CamlHelpers.kB.
 */
using System;

namespace SharePointProvider {
	class JsonAvgFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_AVG(json, jsonpath)' desc='Compute the average value in json according to the JSONPath expression. Return value is numeric or null.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to compute.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes, [x], [2..], [..8] or [1..12] are accepted.'/><output desc='Compute the average value in json according to the JSONPath expression. Return value is numeric or null.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g("JSON_AVG", "You must set at least one parameter.", new object[0]);
			}
			// A null JSON argument returns null before any selection takes place. A missing path
			// argument is handled by SelectPathValues.
			if(argv[0] == null) {
				return null;
			}

			ValueList arrayValues = JsonSumFunction.SelectPathValues(argv);

			double ret = 0;
			int count = 0;
			// Null entries, which appear for indices whose item path found no node, are neither
			// added nor counted. For example, "2", null, "4" gives 6 / 2 = 3.
			foreach(Object o in arrayValues) {
				if(o != null) {
					count++;
					String val = (String)o;
					try {
						ret += CamlHelpers.C(val, 0.0);
					} catch(Exception) {
						throw new ActivityException("The value " + o + " is not a numeric.");
					}
				}
			}
			// With no non-null entries the total is still 0, so the zero total is returned instead
			// of dividing by a zero count.
			if(count == 0)
				return CamlHelpers.kB(ret);
			else
				return CamlHelpers.kB(ret / count);

		}

	}
}

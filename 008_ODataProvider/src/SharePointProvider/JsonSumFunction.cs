/*
 * Sums the entries that SelectPathValues selects. SelectPathValues is also the shared selector
 * used by the average, count, maximum and minimum functions. A path may hold one bracketed index
 * or range. The text before the bracket names the node whose items are iterated, and the text
 * after it names a member inside each item. Each selected item is fetched with its own FindNode
 * lookup.
 */
using System;

namespace SharePointProvider {
	class JsonSumFunction : SqlTextBuilder, IScalarFunction {
		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_SUM(json, jsonpath)' desc='Compute the summary value in json according to the JSONPath expression. Return value is numeric or null.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to compute.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes, [x], [2..], [..8] or [1..12] are accepted.'/><output desc='Compute the summary value in json according to the JSONPath expression. Return value is numeric or null.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 1) {
				throw FunctionErrors.g("JSON_SUM", "You must set at least one parameter.", new object[0]);
			}
			if(argv[0] == null) {
				return null;
			}

			ValueList arrayValues = SelectPathValues(argv);

			double ret = 0;
			// Every entry, including the null ones for unresolved items, goes through
			// CamlHelpers.C with 0.0 as its second argument. A conversion that throws ends the
			// sum.
			foreach(Object o in arrayValues) {
				String val = (String) o;
				try {
					ret += CamlHelpers.C(val, 0.0);
				} catch(Exception) {
					throw new ActivityException("The value " + o + " is not a numeric.");
				}
			}
			return CamlHelpers.kB(ret);
		}

		/// <summary>
		/// Returns one entry per selected index, in index order, holding the item's text or null
		/// when its path finds no node. Any failure comes out as ActivityException.
		/// </summary>
		public static ValueList SelectPathValues(String[] args) {
			try {
				String json = args[0];

				String path = "";
				if(args.Length >= 2) {
					path = args[1];
				}

				//get path
				bool relative = false;
				// A path that does not start with "/" is relative: item indices are zero-based and
				// SetCreateMissingNodes(true) is applied. An absolute path uses one-based indices.
				if(!path.StartsWith("/")) {
					relative = true;
				}
				if(path.StartsWith("$")) {
					path = path.Substring(1);
				}

				SqlTextBuilder2 basePath = new SqlTextBuilder2();
				SqlTextBuilder2 subPath = new SqlTextBuilder2();
				String idx = "";

				// For example, "items[1..3].price" gives the base "/json/items/", the sub-path
				// "/price" and the index "1..3", so the first item lookup is
				// "/json/items/[1]/price".
				basePath.fV("/json/");
				int openBracket = path.IndexOf("[");
				int closeBracket = path.IndexOf("]");
				// Only the first "[" and the first "]" are used. Without both, the base stays
				// "/json/", the index stays empty and all items are taken.
				if(openBracket != -1 && closeBracket != -1) {
					String npath = SplitHelper.k(path, 0, openBracket).Replace('.', '/');
					basePath.fV(npath);
					if (!npath.EndsWith("/") && npath.Length > 0) {
						basePath.fV("/");
					}
					String path2 = path.Substring(closeBracket + 1).Replace('.', '/');
					if (!path2.StartsWith("/") && path2.Length > 0) {
						subPath.fV("/");
					}
					subPath.fV(path2);
					idx = SplitHelper.k(path, openBracket + 1, closeBracket);
				}

				//get index
				bool allItems = false; //index
				bool isRange = false; //range
				int rangeFrom = -1; //range from
				int rangeTo = -1; //range to
				try {
					if(idx.Length > 0) {
						//has index value
						int rangeSep = idx.IndexOf("..");
						if(rangeSep > -1) {
							isRange = true;
							String from = SplitHelper.k(idx, 0, rangeSep);
							rangeFrom = CamlHelpers.b(from, -1);
							String to = idx.Substring(rangeSep + 2);
							rangeTo = CamlHelpers.b(to, -1);
						} else if(SplitHelper.D(idx, "x")) {
							allItems = true;
						} else {
							rangeFrom = CamlHelpers.b(idx, -1);
						}

					} else {
						allItems = true; //all items
					}
				} catch(ProviderException ex) {
					throw new ActivityException("Invalid path : " + path + ", " + ExceptionDescriber.W(ex));
				}

				JsonParser parser = new JsonParser(null, new Object());
				parser.SetStreamMode(true);
				parser.Parse(json);
				parser.SetCreateMissingNodes(relative);

				ValueList values = new ValueList();
				JsonElement arrayNode = parser.FindNode(basePath.ToString());
				if(arrayNode != null) {
					// Every position up to arrayNode.M() is shifted to newI and then tested. For
					// example, with five items, relative "items[1..3]" keeps newI 1, 2 and 3,
					// while absolute "/items[1..3]" keeps the first three items.
					int arrayNodeSize = arrayNode.M();
					for(int i = 0; i < arrayNodeSize; i++) {
						int newI = relative ? i : i + 1;
						bool addValue = false;
						if(isRange) {
							if(newI >= rangeFrom) {
								if(newI <= rangeTo || rangeTo == -1) {
									addValue = true;
								}
							}
						} else if(allItems) {
							addValue = true;
						} else {
							if(newI == rangeFrom) {
								addValue = true;
							}
						}
						if(addValue) {
							String retVal = null;
							JsonElement jsonItem = parser.FindNode(basePath.ToString() + "[" + newI + "]" + subPath.ToString());
							if(jsonItem != null) {
								retVal = jsonItem.s();
							}
							// null is still added when the lookup fails, so each selected index
							// keeps its entry.
							values.Add(retVal);
						}
					}
				}
				return values;

			} catch(Exception e) {
				// Every failure, including the ActivityException for a bad index, is wrapped again
				// in a new ActivityException built from ExceptionDescriber.W(e).
				throw new ActivityException(ExceptionDescriber.W(e));
			}
		}

	}
}

/*
 * Implements JSON_EXTRACT. Each distinct path string is normalized once into a slash-separated
 * form and kept in a static cache. The class then acts as the event sink for the JSON parser:
 * OnStart, OnValue and OnEnd build a JsonNode tree through the instance fields. Finally, extract
 * walks that tree one path segment at a time and formats what it selects. The fields hold state
 * for a single JoinParts call and are reset at the start of each call.
 */
using System;

namespace SharePointProvider {
	class JsonExtractFunction : SqlTextBuilder, IScalarFunction, IJsonEvents, IJsonCallbacks {
		/// <summary>
		/// The text of the last scalar seen by OnValue. OnEnd reads it when the enclosing member or
		/// item closes.
		/// </summary>
		internal String valueText = null;
		/// <summary>
		/// The marker for that scalar: Text2 when it was quoted, C otherwise.
		/// </summary>
		internal int valueType = JsonNode.C;
		/// <summary>
		/// The node under construction. OnStart moves it down into new children, and OnEnd moves it
		/// back up.
		/// </summary>
		internal JsonNode currentNode = null;
		internal global::JsonParser parser;
		/// <summary>
		/// Set by the first OnStart. If no start event fires it stays null, and JoinParts then
		/// returns null.
		/// </summary>
		internal JsonNode rootNode;

		public string GetDocumentation() {
			string sBI = "<mirorel:info title='JSON_EXTRACT(json, jsonpath)' desc='Selects a value in json according to the JSONPath expression. The JSONPath must be a string constant. Returns the value in JSON string format.'><ns prefix=SqlString         name=http://www.formatters.example/formatters/string /><input name='json' desc='The JSON document to extract.' required='true'/><input name='jsonpath' desc='The JSONPath used to select the nodes. The value of the nodes selected will be returned in a token-separated list.' required='true'/><output desc='Selects a value in JSON according to the JSONPath expression. The jsonpath parameter must be a string constant. Returns the value in JSON string format.' xsi:type='string'/></mirorel:info>";
			return sBI;
		}

		public override string JoinParts(string[] argv) {
			int length = argv.Length;

			if(length < 2) {
				throw FunctionErrors.g("JSON_EXTRACT", "You must set at least two parameters.", new object[0]);
			}
			if(argv[0] == null) {
				return null;
			}
			String json = argv[0];
			String jsonpath = argv[1];
			if(json == null) {
				return json;
			}

			// The outer check skips the lock when the path is already cached; normalization itself
			// runs inside the lock.
			if(!pathCache.ContainsKey(jsonpath)) {
				String syncRoot;
				System.Threading.Monitor.Enter(syncRoot = "");
				try {
					if(!pathCache.Contains(jsonpath)) {
						//normalize path
						String path = jsonpath;
						String fpath = path;
						// Strips the prefix before dots become slashes. For example,
						// "$.store.book" becomes ".store.book" and then "/store/book", and "x.a.b"
						// becomes "/a/b".
						if(path.StartsWith("$")) {
							fpath = path.Substring(1);
						} else if(path.StartsWith("x.")) {
							fpath = path.Substring(1);
						} else if(path.StartsWith("/json")) {
							fpath = "/" + path.Substring(5);
						}
						// Trims a leading dot before a bracket, so "$.[0].a" becomes "[0]/a", an
						// index on the root itself.
						if(fpath.StartsWith(".[")) {
							fpath = fpath.Substring(1);
						}
						fpath = fpath.Replace('.', '/');
						if(fpath.Equals("/")) {
							fpath = "/*";
						}
						// The key is the caller's original string, which matches the
						// pathCache.Get(jsonpath) lookup below.
						pathCache.Put(path, fpath);
					}
				} finally {
					System.Threading.Monitor.Exit(syncRoot);
				}
			}

			// The fields must be reset, because OnStart treats a null currentNode as the start of
			// a new document.
			rootNode = null;
			currentNode = null;
			parser = new global::JsonParser((IJsonEvents)this);
			parser.r(false);
			parser.T("CacheContent=False");
			parser.T("FireEventsOnBrackets=True");
			parser.k(json);

			if(rootNode == null) {
				return null;
			}

			// Lower-cased because OnStart lower-cases member names, so matching names ignores
			// case.
			String npath = pathCache.Get(jsonpath).ToLower();
			String[] pathArr = CamlHelpers.h(npath, true, "/");

			String ret = null;
			// An invalid index anywhere in the walk throws ProviderException, which is turned into
			// a null result.
			try {
				ret = extract(rootNode, pathArr, 0);
			} catch(ProviderException) {
				return null;
			}

			if(ret == null) {
				return null;
			} else {
				return ret;
			}

		}

		/// <summary>
		/// Matches pathArr[depth] against the children of node and recurses for each following
		/// segment. It returns the formatted node at the last segment, or the results collected
		/// from deeper levels joined together. A segment may carry a bracketed index, which
		/// lookupIdx applies once the name has matched.
		/// </summary>
		private string extract(JsonNode node, string[] pathArr, int depth) {
			if(pathArr == null || pathArr.Length == 0 || depth > pathArr.Length) {
				return null;
			}

			String values = null;

			String p = pathArr[depth];
			String idx = "";
			// Splits the segment into a name and a lower-cased index. For example, "book[2]" gives
			// p "book" and idx "2", and "book[last()-1]" gives idx "last()-1".
			if(p.IndexOf('[') >= 0) {
				try {
					idx = SplitHelper.k(p, p.IndexOf('[') + 1, p.IndexOf(']')).ToLower().Trim();
					if(idx.StartsWith("last()")) {
						idx = CamlHelpers.k(idx, " ", "");
						// After last(), only a minus offset is allowed, so "last()+1" is rejected.
						if(idx.Length > 6 && idx[6] != '-') {
							throw new ProviderException("JSON_EXTRACT", "Invalid index value specified.");
						}
					}
					p = SplitHelper.k(p, 0, p.IndexOf('['));
				} catch(Exception) {
					throw new ProviderException("JSON_EXTRACT", "Invalid index value specified.");
				}
			}

			// At the first segment, two forms apply the index to the node itself instead of
			// searching its children: a "*" on a node marked t, or an empty name that carries an
			// index.
			if(depth == 0 && (p.Equals("*") && (node.u() == JsonNode.t) || (p.Length == 0 && idx.Length > 0))) {
				node = lookupIdx(node, idx);
				if(pathArr.Length == 1) {
					return FormatNode(node);
				} else {
					String retval = extract(node, pathArr, depth + 1);
					if (retval != null) {
						values += retval;
					}
				}
			} else {
				bool matched = false;
				// matched stops the scan, so only the first child that matches is followed.
				for (int i = 0; !matched && (i < node.X().F()); i++) {
					// When the current node is marked t by "[" and a child was created as a U node
					// by "{", the same segment is applied inside each such child, and the results
					// are joined with commas.
					if (node.u() == JsonNode.t && (node.X().a(i).u() == JsonNode.U)) {
						if (values != null && values.Length > 0) {
							values += ",";
						}
						String retval = extract(node.X().a(i), pathArr, depth);
						if(retval != null) {
							values += retval;
						}
					} else if (p.Equals(node.X().a(i).T()) || p.Equals("*")) {
						matched = true;
						node = node.X().a(i);
						node = lookupIdx(node, idx);
						if (depth == pathArr.Length - 1) {
							return FormatNode(node);
						} else {
							String retval = extract(node, pathArr, depth + 1);
							if(retval != null) {
								values += retval;
							}
						}
					}
				}
			}


			return values;
		}

		/// <summary>
		/// An empty or "*" index returns the node unchanged. A number selects that position.
		/// "last()" starts from node.X().F() - 1, and a "last()-n" index subtracts the value after
		/// "last()-", so "last()-1" lands one below "last()".
		/// </summary>
		private JsonNode lookupIdx(JsonNode node, String idx) {
			if(CamlHelpers.kn(idx) || idx.Equals("*")) {
				return node;
			}
			int i = -1;
			if(idx.StartsWith("last()")) {
				i = node.X().F() - 1;
				if(idx.Length > 6) {
					try {
						i -= CamlHelpers.kQ(idx.Substring(7));
					} catch(Exception) {
						throw new ProviderException("JSON_EXTRACT", "Invalid index value specified.");
					}
				}
			} else {
				try {
					i = CamlHelpers.kQ(idx);
				} catch(Exception) {
					throw new ProviderException("JSON_EXTRACT", "Invalid index value specified.");
				}
			}
			// An index at or above node.X().F() throws the invalid-index error.
			if(i >= node.X().F()) {
				throw new ProviderException("JSON_EXTRACT", "Invalid index value specified.");
			}

			return node.R(i);
		}

		/// <summary>
		/// Chooses the output by node marker: H gives j(), U writes through L into a buffer, and t
		/// gives its children's j() joined with commas when the first child is H, or the L output
		/// otherwise. A t node with no children gives "", and any other marker gives null.
		/// </summary>
		private String FormatNode(JsonNode node) {
			String result = null;
			if(node.u() == JsonNode.H) {
				if(result == null) {
					result = "";
				}
				result += node.j();
				return result;
			} else if(node.u() == JsonNode.U) {
				if(result == null) {
					result = "";
				}
				SqlTextBuilder2 buffer = new SqlTextBuilder2();
				node.L("", buffer, false);
				result += buffer.ToString();
				return result;
			} else if(node.u() == JsonNode.t) {
				if(result == null) {
					result = "";
				}

				if(node.X().F() > 0) {
					if (node.R(0).u() == JsonNode.H) {
						foreach(JsonNode item in node.X()) {
							if(result.Length > 0) {
								result += ",";
							}
							result += item.j();
						}
					} else {
						SqlTextBuilder2 buffer = new SqlTextBuilder2();
						node.L("", buffer, false);
						result += buffer.ToString();
					}
				}
				return result;
			}
			return null;
		}

		/// <summary>
		/// Stores the scalar for OnEnd. Surrounding quotes are removed and mark the value as Text2;
		/// an unquoted token is marked C. The text is passed through CamlHelpers.Mw either way.
		/// </summary>
		public void OnValue(string text) {
			if(text[0] == '"' && text[text.Length - 1] == '"') {
				valueType = JsonNode.Text2;
				text = SplitHelper.k(text, 1, text.Length - 1);
			} else {
				valueType = JsonNode.C;
			}
			valueText = CamlHelpers.Mw(text);
		}

		/// <summary>
		/// An unnamed end adds the pending scalar as an H child, which is how array items are
		/// stored. "}" moves up only when the parent is marked t, undoing the child that OnStart
		/// pushed for an object inside an array. Any other name, except "]", stores the pending
		/// value on the current member and moves up to its parent. ProviderException is ignored, so
		/// the parse continues.
		/// </summary>
		public void OnEnd(string name) {
			try {
				if(CamlHelpers.kn(name)) {
					this.currentNode.s(new JsonNode(JsonNode.H, "", this.valueText, valueType));
				} else if(name.Equals("}")) {
					if(this.currentNode.a() != null && this.currentNode.a().u() == JsonNode.t) {
						this.currentNode = this.currentNode.a();
					}
				} else if(!(name.Equals("}") || name.Equals("]"))) {
					this.currentNode.G(valueType);
					this.currentNode.W(this.valueText);
					this.currentNode = this.currentNode.a();
				}
			} catch(ProviderException) {
			}
		}

		/// <summary>
		/// The first start event creates the root, named "json". After that, "[" marks the current
		/// node t. "{" opens a new U child inside a t node, and otherwise marks the current node U.
		/// Any other name opens an H child with the lower-cased name, linked to its parent through
		/// e so that OnEnd can move back up.
		/// </summary>
		public void OnStart(string name) {
			try {
				if(this.currentNode == null) {
					this.rootNode = new JsonNode(JsonNode.U, "json", "");
					this.currentNode = this.rootNode;
					return;
				}

				if(name.Equals("[")) {
					this.currentNode.F(JsonNode.t);
				} else if(name.Equals("{")) {
					if(this.currentNode.u() == JsonNode.t) {
						JsonNode child = new JsonNode(JsonNode.U);
						child.e(this.currentNode);
						this.currentNode.s(child);
						this.currentNode = child;
					} else {
						this.currentNode.F(JsonNode.U);
					}
				} else {
					JsonNode child = new JsonNode(JsonNode.H, name.ToLower());
					child.e(this.currentNode);
					this.currentNode.s(child);
					this.currentNode = child;
				}
			} catch(ProviderException) {
			}
		}

		/// <summary>
		/// Number, separator and keyword events take no part in building the tree and are ignored.
		/// </summary>
		public void OnNumber(int position, string text) {
		}
		public void OnSeparator(string text) {
		}
		public void OnKeyword(string text) {
		}
		/// <summary>
		/// Shared by all instances. It maps the caller's path string to its normalized form and is
		/// filled under the lock in JoinParts.
		/// </summary>
		private static TypedHashtable<String, String> pathCache = new TypedHashtable<String, String>();
	}
}

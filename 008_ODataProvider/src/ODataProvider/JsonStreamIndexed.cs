using System;

namespace ODataProvider {
    internal partial class JsonStreamIndexed: XmlStreamConverter {
        /// <summary>
        /// Example: the key "a[0]/b" with no '@' sets S and m and records I.O("a/b", "a[0]/b").
        /// </summary>
        public override void SetPathMap(NameValueStore map) {
            ApplyPathMap(map, false);
            if (hasPathMap) {
                KeyEnumerator keys = pathMap.i();
                while (keys.Dn()) {
                    string key = (string)keys.DS();
                    string path;
                    int at = key.IndexOf('@');
                    if (at > 0) {
                        path = TextHelper.Substring(key, at);
                        key = TextHelper.Substring(key, 0, at);
                    } else {
                        path = "";
                    }
                    // G is set once any key ends in "]"; StoreValueAt and StoreAttribute then also
                    // try an indexed form of every key.
                    if (!G && key.EndsWith("]")) {
                        G = true;
                    }
                    if (key.IndexOf('[') > 0) {
                        S = true;
                        // The test holds when "[0]" is absent or not at the very end. "a[0]/b"
                        // (length 6, found at 1) passes, while "a/b[0]" (found at 3, and 3 < 3 is
                        // false) does not.
                        if (key.IndexOf("[0]") < (key.Length - 3)) {
                            m = true;
                            string replace = StringHelper.Replace(key, "[0]", "");
                            if (key.EndsWith("[0]")) {
                                key = TextHelper.Substring(key, 0, key.Length - 3);
                            }
                            I.O(replace + path, key + path);
                        }
                    }
                }
            }
        }

		/// <summary>
		/// H takes pathBuilder's text before base.OnStartElement runs, so the repeat test below
		/// sees the path as it was before this element.
		/// </summary>
		public override void OnStartElement(string namespaceUri, string elementName, string qualifiedName, bool isEmpty) {
			if (Error != null) {
				return;
			}
            // AddAttributePaths returns early while o is false, so attribute keys are built only
            // after this element's segment is in r.
            o = false;
            H = pathBuilder.ToString();
            base.OnStartElement(namespaceUri, elementName, qualifiedName, isEmpty);
			if (outputBuffer.V()) {
				try {
					// When r.X() exceeds outputBuffer.G().Length, a segment is appended. For
					// localName "item", a pathStack.a(parent) of 2 on a repeated parent gives
					// "[2]/item"; otherwise the segment is "/item".
					if ((r.X() > outputBuffer.G().Length)) {
                        int parent = pathStack.xz() - 2;
						if (pathStack.a(parent) > 0 && H.Length > outputBuffer.G().Length && (pendingValue != null || repeatPaths.ContainsKey(H))) {
							PushIndexedPath("[" + pathStack.a(parent) + "]/" + localName);
						} else {
							PushIndexedPath("/" + localName);
						}
                    } else {
                        // Otherwise w is set to -1, 0 goes to r.V, and the whole pathBuilder text
                        // is pushed as the first segment.
                        w = -1;
                        r.V(0);
                        PushIndexedPath(pathBuilder.ToString());
                    }
                    o = true;
                    AddAttributePaths();
                } catch (System.Exception ex) {
					// The exception is kept in Error, and the Error checks make both element
					// handlers ignore every later event.
					Error = ex;
					return;
				}
			}
		}

		public override void OnEndElement(string namespaceUri, string elementName, string qualifiedName, bool isEmpty) {
			if (Error != null) {
				return;
			}
			// The base class runs before PopIndexedPath, and an exception from either one is kept
			// in Error.
			try {
				base.OnEndElement(namespaceUri, elementName, qualifiedName, isEmpty);
				PopIndexedPath();
			} catch(System.Exception ex) {
				Error = ex;
			} finally {
			}
		}

		protected internal override void AddAttributePaths() {
			if (outputBuffer.V()) {
                if (!o) {
                    return;
                }
                int c = parser.q();
                string key;
                for (int i = 0; i < c; i++) {
                    if (pathStack.xp() > 0 && (pathBuilder.X() > outputBuffer.G().Length && repeatPaths.ContainsKey(pathBuilder.ToString()))) {
                        key  = r.ToString() + "[" + pathStack.xp() + "]@" + parser.r(i);
                    } else {
                        key = r.ToString() + "@" + parser.r(i);
                    }
					StoreAttribute(key, parser.r(i), parser.qg(i));
				}
			} else {
				base.AddAttributePaths();
			}
		}

		/// <summary>
		/// Sends every value through StoreValueAt with indexedOnly false, so both the indexed and
		/// the plain stores can run.
		/// </summary>
		protected internal override void WriteValue(string value) {
			StoreValueAt(value, false);
		}

		/// <summary>
		/// Writes the text from valueBuilder under key r, or null when isEmptyValue is set; the
		/// value argument is only forwarded to the base class.
		/// </summary>
		protected internal override void StoreValueAt(string value, bool indexedOnly) {
            string key = r.ToString();
            // m is set by SetPathMap, and a key that was recorded there in its "[0]"-stripped form
            // is replaced by I.e(key) before any lookup.
            if (m) {
                if (I.ContainsKey(key)) {
                    key = I.e(key);
                }
            }
            // With G set, the key is retried with the pathStack.xp() count appended; for example,
            // "/a/b" and 2 give "/a/b[2]". That form is written through k only if pathMap holds
            // it.
            if (G) {
                string replace = key + "[" + pathStack.xp() + "]";
                if (pathMap.ContainsKey(replace)) {
                    outputBuffer.k(replace, (String)pathMap.r(replace), isEmptyValue ? null : valueBuilder.ToString());
                }
            }
			// A call with indexedOnly true does only the indexed attempt above.
			if (indexedOnly) {
				return;
			}
			// A key found in pathMap while S is set is written with its mapped value through k.
			// Keys with '[' past position 0 also go to the base class in indexed-only mode.
			if (S && pathMap.ContainsKey(key)) {
				outputBuffer.k(key, (String)pathMap.r(key), isEmptyValue ? null : valueBuilder.ToString());
				if (key.IndexOf('[') > 0) {
					base.StoreValueAt(value, true);
				}
			} else if (emitValues && outputBuffer.V()) {
                // Paths marked with JsonPathBuilder.WildcardMarker are left entirely to the base
                // class.
                if (hasWildcards && (pathBuilder.h(JsonPathBuilder.WildcardMarker) > 0)) {
                    base.StoreValueAt(value, false);
                    return;
                }
                else if ((hasPathMap && pathMap.ContainsKey(key)) == false) {
                    outputBuffer.O(key, isEmptyValue ? null : valueBuilder.ToString());
                } else {
                    base.StoreValueAt(value, false);
                    return;
                }
				base.StoreValueAt(value, true);
			} else {
				base.StoreValueAt(value, true);
			}
		}

        protected internal override void StoreAttribute(string key, string name, string value) {
            if (m) {
                if (I.ContainsKey(key)) {
                    key = I.e(key);
                }
            }
            if (G) {
                // The indexed form puts the count before the last '@'; for example, "/a/b@id" with
                // xp() 2 becomes "/a/b[2]@id".
                string replace = TextHelper.Substring(key, 0, key.LastIndexOf('@')) + "[" + pathStack.xp() + "]@" + name;
                if (pathMap.ContainsKey(replace)) {
                    outputBuffer.k(replace, (string)pathMap.r(replace), value);
                }
            }
            if (S && pathMap.ContainsKey(key)) {
                outputBuffer.k(key, (String)pathMap.r(key), value);
				if (key.IndexOf("[") > 0) {
					base.StoreMapped(pathBuilder.ToString() + "@" + name, name, value, true);
				}
			} else if (emitValues && outputBuffer.V()) {
				outputBuffer.O(key, value);
			} else if (hasPathMap) {
				base.StoreMapped(pathBuilder.ToString() + "@" + name, name, value, true);
			}
		}

		/// <summary>
		/// w is incremented before use, so after a reset to -1 the first segment's saved r.X()
		/// lands in aqo[0].
		/// </summary>
		private void PushIndexedPath(string segment) {
			w++;
			aqo[w] = r.X();
			r.vQ(segment);
		}

		private void PopIndexedPath() {
			// The w < 0 guard makes a pop with nothing pushed, including one after a reset, do
			// nothing.
			if (w < 0) {
				return;
			}
			r.V(aqo[w]);
			w--;
		}
	}
}

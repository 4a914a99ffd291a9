using System;

namespace ceo190K
{
	internal class JsonPathWriter {
		private ObjectList rootNodes;
		private JsonNode current;

		protected internal bool a = false;
		protected internal bool amp = false;
		protected internal bool J = true;

		public JsonPathWriter() {
			rootNodes = new ObjectList();
		}

		public void B(bool c) {
			a = c;
		}

		/**
	 * Structure (Object/Structure): The json is loaded internally by 
	 * tracking the specifically named Xpath nodes.  This Xpath is used
	 * to store the data of that node as well as the enclosed object.
	 * The lowest level Xpath is the lists type.
	 * Usually this is input in the form of:
	 * xpath root node - Xpath[][][][]
	 * 
	 * Special Xpath Nodes:
	 * Empty String - This node name is used to store text as a node for outputs like:
	 * { "key" : "value" }
	 * 
	 * @param xpath
	 * @param value
	 * @param type
	 */
		public void C(string xpath, string value, int type, bool asTextNode) {
			try {
				// The xpath is split on '/', and empty segments such as the leading one are
				// skipped below.
				string[] parts = AL.Split(xpath, false, '/');
				string text = value;
				if (!AL.IsNullOrEmpty(text)) {
					if (type == JsonNode.LiteralKind) text = this.EncodeValue(value);
					else if (type == JsonNode.ObjectKind) text = text.Trim();
				}
				// Every segment moves current one level down; current is reset to null at the end
				// so the next call starts again from the roots.
				for (int l = 0; l < parts.Length; l++) {
					
					string part = parts[l];
					if (part.Equals("")) continue;
					bool last = (l == parts.Length - 1);
					string name = BaseName(part);
					// A segment without brackets has index 0; "Contact[2]" gives index 2.
					int index = 0;
					if (part.IndexOf('[') > 0)
						index = ParseIndex(part);
					// NODE DOES NOT EXIST
					if (current == null) {
						foreach(JsonNode root in rootNodes)
							if (root.GetName().Equals(name)) {
							current = root;
							break;
						}

						// NOTHING EXISTS AT ALL
						if (current == null) {
							current = new JsonNode(name, "");
							if (last) {
								if (type == JsonNode.ArrayKind && text != null) {
									JsonNode leaf = new JsonNode("",text);
									current.AddChild(leaf);
								} else 
									current.SetValue(text); //LEAF
								current.SetKind(type);
							} else if (amp && type<=JsonNode.LiteralKind) {
								// In row mode, a root whose next segment is "Row" becomes a list,
								// and any other root becomes an object.
								if (BaseName(parts[l+1]).Equals("Row")) {
									current.SetKind(JsonNode.ArrayKind);
								} else {
									current.SetKind(JsonNode.ObjectKind);
								}
							} // Singular Object
							rootNodes.Add(current);
						// SOMETHING EXISTS, AND SO DOES THIS NODE
						} else {
							if (type == JsonNode.ArrayKind && index > 0) {
								// Add New Node With Value
								JsonNode leaf = new JsonNode("", text);
								// This is the case where a list is put on a list like //Contacts[0]/Contact/Email
								if (current.GetChildren().Size() > 0 && current.GetChild(0).GetName().Equals("Row")) {
									JsonNode row = new JsonNode("Row", "", JsonNode.ArrayKind);
									row.AddChild(leaf);
									current.AddChild(row); // Add to last Element in Row List
								// Normal Case
								} else current.AddChild(leaf);
							} else if (last && type > JsonNode.LiteralKind) { //This catches single valued object that aren't actual arrays
								current.SetKind(type);
							}
						}
					// SOMETHING EXISTS
					} else {
						bool found = false;
						int position=-1;
						int foundAt=-1;
						// The search stops once position reaches the index, so foundAt is the
						// match at the requested index, or the last match seen.
						for (int j=0;j<current.GetChildren().Size() && position<index;j++) {
							if (current.GetChild(j).GetName().Equals(name)) {
								found = true;
								foundAt = j;
								// For a final list value, position jumps to the child count of
								// that node, so the new value is appended to it.
								if (last && ((type == JsonNode.ArrayKind && !name.Equals("Row")) || (amp && current.GetChild(j).GetKind()==JsonNode.ArrayKind))) {
									position = current.GetChild(j).GetChildren().Size()-1;
								} else
									position++;
							}
						}

						// Neither Element In Correct Place Nor Array Element This Location
						// NEW NODE
						if (amp) {
							if (!found) {
								JsonNode child = new JsonNode(name, (last) ? text : "", type);
								if (current.GetName().Equals("Row")) current.SetKind(JsonNode.ObjectKind);
								current.AddChild(child); current = child;
							} else {
								if (position==index) { // Its in the right location
									if (last) {current=current.GetChild(foundAt);current.SetValue(text);}
									else current=current.GetChild(foundAt);
								} else {
									if (foundAt >= 0 && foundAt < current.GetChildren().Size()) {
										JsonNode existing = current.GetChild(foundAt);
										if (last) {
											// A scalar that gets a second value becomes a list:
											// its old value moves into an unnamed child and the
											// new value is added after it.
											if (existing.GetChildren().Size()==0 && existing.GetKind() != JsonNode.ArrayKind) {
												JsonNode moved = new JsonNode("",existing.GetValue(),existing.GetKind());
												existing.SetValue(""); existing.SetKind(JsonNode.ArrayKind); existing.AddChild(moved);
											}
											// Case when no list and a list is present //Contacts/Contact[0]/Email
											if (!existing.GetChild(0).GetName().Equals("Row")) {
												JsonNode leaf = new JsonNode("",text,type);
												existing.AddChild(leaf);
											}
										} else { // Add empty node, if a row element is marked
											if (name.Equals("Row")) {
												JsonNode row = new JsonNode("Row", "", (type<JsonNode.ObjectKind) ? JsonNode.ObjectKind : type);
												current.AddChild(row);
												current = row;
											}
											// Wrap with a row element if provided with row indexer.
											else {
												if (!existing.GetChild(0).GetName().Equals("Row")) {
													// Existing children are wrapped into one "Row" and a
													// new empty "Row" is added, so the node now holds
													// two rows.
													JsonNode row = new JsonNode("Row", JsonNode.ObjectKind, new ObjectList(existing.GetChildren()));
													existing.ClearChildren(); existing.SetKind(JsonNode.ArrayKind); existing.AddChild(row);
													row = new JsonNode("Row", "", JsonNode.ObjectKind);
													existing.AddChild(row);
													current = row;
												} else {
													// A new row is appended only when the index is one
													// past the last row; any other index reuses the last
													// row.
													if (index==existing.GetChildren().Size()) {
														JsonNode row = new JsonNode("Row", "", JsonNode.ArrayKind);
														existing.AddChild(row);
														current=row;
													} else
														current=existing.GetChild(existing.GetChildren().Size()-1);
												}
											}
										}
									} else {
										// Indexes must increase by one; jumping from [0] to [2] is
										// rejected.
										throw new OperationException("Invalid Xpath", "XPath index is invalid.  You have skipped a repeated element.");
									}
								}
							}
						} else {
							if (!found) {
								JsonNode child;
								if (last && type == JsonNode.ArrayKind && text!=null) {
									current.SetKind(JsonNode.ObjectKind);
									// An unnamed child holds the text when asTextNode is set or
									// the text is empty; otherwise the value is stored on the node
									// itself.
									if (asTextNode || AL.IsNullOrEmpty(text)) {
										child = new JsonNode(name,"",type);
										JsonNode leaf = new JsonNode("",text);
										child.AddChild(leaf);
									} else {
										child = new JsonNode(name,text,type);
									}
								} else {
									if (name.Equals("Row")) {
										// When the first "Row" appears, each existing sibling that
										// is not a row is renamed to "Row" and its content is
										// moved into a child.
										for (int j=0;j<current.GetChildren().Size();j++) if (!current.GetChild(j).GetName().Equals("Row")) {
											JsonNode existing = current.GetChild(j); JsonNode moved = new JsonNode(existing.GetName(),existing.GetValue(),existing.GetKind()); existing.SetName("Row"); existing.SetValue(""); existing.SetKind(JsonNode.ArrayKind); existing.AddChild(moved);
										}
										if (current.GetKind() == JsonNode.ObjectKind) current.SetKind(JsonNode.ArrayKind);
										child = new JsonNode(name, (last) ? text : "", (type<JsonNode.ObjectKind) ? JsonNode.ObjectKind : type);
									} else if (!last) {
										if (current.GetName().Equals("Row")) current.SetKind(JsonNode.ObjectKind);
										child = new JsonNode(name, "", JsonNode.ObjectKind);
									} else {
										if (type==JsonNode.ArrayKind)current.SetKind(JsonNode.ObjectKind);
										child = new JsonNode(name, text, type);
									}
								}
								current.AddChild(child); current = child;
								
							} else {
								if (position==index) { // Its in the right location
									if (last) {current=current.GetChild(foundAt);current.SetValue(text);}
									else current=current.GetChild(foundAt);
								} else if (position==index-1) {
									JsonNode existing = current.GetChild(foundAt);
									if (name.Equals("Row")) {
										JsonNode row = new JsonNode("Row", "", (type<JsonNode.ObjectKind) ? JsonNode.ObjectKind : type);
										if (last)row.AddChild(new JsonNode("", text, type));
										current.AddChild(row);
										current = row;
									// Pointing to something that doesn't exist
									} else if (last && type == JsonNode.ArrayKind) {
										JsonNode entry = current.GetChild(foundAt);
										if (entry.GetChildren().Size() > 0 && entry.GetChild(0).GetName().Equals("Row")) {
											entry = new JsonNode("Row", "", JsonNode.ArrayKind);
											entry.AddChild(new JsonNode("", text));
										} else {
											entry = new JsonNode("", text);
										}
										current.GetChild(foundAt).AddChild(entry);
									} else if (last && existing.GetChildren().Size()==0 && existing.GetKind() != JsonNode.ArrayKind) {
										JsonNode moved = new JsonNode("",existing.GetValue(),existing.GetKind());
										existing.SetValue(""); existing.SetKind(JsonNode.ArrayKind); existing.AddChild(moved);
										JsonNode leaf = new JsonNode("",text,type);
										existing.AddChild(leaf);
									} else {
										JsonNode child = new JsonNode(name, text, type);
										current.AddChild(child); current = child;
									}
								// NOT CORRECT
								} else {
									if (last) {current=current.GetChild(foundAt);current.SetKind(type);}
									else
										throw new OperationException("Invalid Xpath", "XPath index is invalid.  You have skipped a repeated element.");
								}

							}
						}
					}
				}
				current = null;
			} catch (OperationException ex) {
				current = null;
				// Path errors are rethrown as WrappedOperationException, with the message from the inner error.
				throw new WrappedOperationException("Error adding XPath: " + ex.r());
			}
		}
		
		private int ParseIndex(string part) {
			int open = part.IndexOf('[');
			int close = part.IndexOf(']');
			string digits = "0";
			if (open >= 0 && close >= 0) {
				digits = part.Substring(open+1, close-(open+1));
			}
			int index;
				try {
					// Anything in brackets other than a number, such as "[@id]", is rejected.
					index = AL.ToInt(digits);
				} catch(Exception) {
					throw new OperationException("JsonWriter Error", "Illegal XPath, predicate only supports indicies. XPath="+part);
				}
			return index;
		}

		private string EncodeValue(string value) {
			
				string encoded;
				if (value == null) encoded = value;
				else
				if (a) {
					encoded = AL.EscapeJson(value);
				} else encoded = value;
				
				return encoded;
		}

		private string BaseName(string part) {
			int open = part.IndexOf('[');
			string name;
			if (open >= 0) {
				name = part.Substring(0, open);
			} else name = part;
			return name;
		}

		public override string ToString() {
			TextBuilder builder = new TextBuilder();
			for (int i = 0; i < rootNodes.Size(); i++)
				((JsonNode) rootNodes.Get(i)).Write("", builder, J);
			string result;
			// A result that holds only an empty array or an empty object comes out as an empty
			// string.
			if (builder.ToString().Equals("[]") || builder.ToString().Equals("{}")) result = "";
			else result = builder.ToString();
			return result;
		}

	}
}

/*
 * Turns a stream of JSON parser callbacks into rows of IDataNode2 columns. WriteStartToken extends
 * three path builders (PathBuilder with concrete array indexes, KeyBuilder and IndexBuilder with
 * "[i]" placeholders) and saves offsets so that PopPath can restore them. WriteValue collects
 * scalar text in ValueBuffer. WriteToken then looks the current path up in ElementNames,
 * AttributeNames or ValueAliases and writes the value through SetColumn. EndElement runs when
 * KeyBuilder reaches RootPath or RootKey: it applies the accumulated ObjectValues and
 * ArrayTextValues, moves finished nodes into Nodes, and FlushNodes hands those rows to Writer or
 * Output. Any exception in a callback is stored in Error, and every later callback then returns
 * without doing anything.
 */
using System;
using System.Collections;
namespace SharePointProvider {
	internal class JsonXmlWriter : IJsonCallbacks {
		/// <summary>
		/// Compared against PushModeEachEntry, PushModeDelimited and PushModeWithIndex; it decides
		/// how repeated and array values become columns.
		/// </summary>
		private int pushMode;
		protected internal RequestParameters ElementNames;
		protected internal RequestParameters AttributeNames;
		/// <summary>
		/// Column name mapped to the values collected outside array mode; FlushNodes copies every
		/// entry onto each emitted row.
		/// </summary>
		protected internal TypedHashtable<string, ItemCursor<string>> ArrayValues;
		/// <summary>
		/// When PathBuilder or KeyBuilder matches an entry here while not in array mode, array mode
		/// starts and the current key becomes RootPath.
		/// </summary>
		protected internal TypedHashtable<string, string> AttributePaths;
		/// <summary>
		/// A KeyBuilder match here switches to root-array mode, with RootKey set to that key.
		/// </summary>
		protected internal TypedHashtable<string, string> SkipPaths;
		protected internal TypedHashtable<string, string> TemplatePaths;
		internal RequestParameters ValueAliases;
		/// <summary>
		/// Placed between successive values in ValueBuffer and between values appended to an
		/// accumulated column.
		/// </summary>
		private string valueSeparator;
		/// <summary>
		/// KeyBuilder or IndexBuilder path mapped to the column that receives a raw subtree;
		/// WriteStartToken also adds entries when rawDepth is set.
		/// </summary>
		private RequestParameters rawValuePaths;
		private string rawFormat;
		private bool rawJsonOption;
		private bool isWriting;
		public bool ForceRootElement;
		protected internal bool UseXmlAttributes;
		private char pathSeparator;
		protected internal string NamespacePrefix;
		private bool stripLeadingIndexes;
		private bool writeNullObjects;
		private bool padArrayColumns;
		private bool collectArrayPaths;
		private bool writeRepeatOrder;
		private bool writeRepeatName;
		/// <summary>
		/// Negative turns automatic raw registration off; otherwise the key is registered once
		/// arrayDepth equals rawDepth + 1.
		/// </summary>
		private int rawDepth;
		/// <summary>
		/// Negative turns item limiting off; otherwise limitDepth marks the array level whose items
		/// are dropped once Path.n there reaches this value.
		/// </summary>
		private int arrayItemLimit;
		private bool normalizeColumns;
		private int batchSize;
		private bool keepIndexBrackets;
		protected internal ItemList<IDataNode2> Nodes;
		protected internal ItemList<IDataNode2> PendingNodes;
		protected internal IDataNode2 CurrentNode;
		protected internal IDataNode2 CurrentArrayNode;
		protected internal SqlTextBuilder2 ValueBuffer;
		protected internal bool HasValue;
		protected internal SqlTextBuilder2 PathBuilder;
		protected internal SqlTextBuilder2 KeyBuilder;
		protected internal SqlTextBuilder2 IndexBuilder;
		/// <summary>
		/// Each offset list is pushed whenever its builder is extended, and PopPath pops it; pushes
		/// and pops must stay paired.
		/// </summary>
		protected internal ItemCursor<int> PathOffsets;
		protected internal ItemCursor<int> KeyOffsets;
		protected internal ItemCursor<int> IndexOffsets;
		private RequestParameters excludedAliases;
		/// <summary>
		/// Copy of PathBuilder taken after each named push and each pop; it is used for the
		/// ValueAliases lookup.
		/// </summary>
		private string currentPath;
		protected internal string RootPath;
		protected internal string RootKey;
		protected internal string LastValueKey;
		protected internal bool IsInArray;
		protected internal bool IsRootArray;
		internal TypedHashtable<string, SqlTextBuilder2> TextValues;
		internal TypedHashtable<string, SqlTextBuilder2> ObjectValues;
		internal TypedHashtable<string, SqlTextBuilder2> ArrayTextValues;
		/// <summary>
		/// While true, values go into rawXml or rawJson instead of columns, until CaptureRaw
		/// reaches the registered path.
		/// </summary>
		private bool capturingRaw;
		private int rawStartDepth;
		private XPathXmlBuilder rawXml;
		private JsonBuilder rawJson;
		/// <summary>
		/// Token, depth, closing token and index seen last; when the same name repeats at the same
		/// depth, the value counts as a repeat.
		/// </summary>
		private string previousToken;
		private string previousValue;
		private int previousDepth;
		private int previousIndex;
		private int arrayStartIndex;
		private TypedHashtable<string, bool> arrayPaths;
		/// <summary>
		/// Nesting count inside array mode; it is set to -1 whenever a closing token arrives
		/// outside array mode.
		/// </summary>
		private int arrayDepth;
		private string repeatElementName;
		/// <summary>
		/// Array level where item limiting is active, or -1 when no limit is in force.
		/// </summary>
		private int limitDepth;
		protected internal ListQueryStatement Writer;
		internal PathStack Path;
		protected internal NodeSink Output;
		protected internal Exception Error;
		internal SqlTextBuilder2 SuffixBuilder;
		internal SqlTextBuilder2 RowBuffer;
		public bool IsWriting() {
			return isWriting;
		}
		private void FlushNodes() {
			// Batched output sends the whole Nodes list to Output in one call after the per-row
			// values are applied; otherwise each row is attached to a node obtained from Writer.
			bool sendToOutput = Output != null && batchSize > 0;
			// Normalization runs only while writing; NodeHelper replaces both accumulators before
			// they are copied.
			if (normalizeColumns && IsWriting()) {
				if (Nodes.e() > 0) {
					CamlHelpers.P((RequestParameters)(object)Nodes.cf(0).GetTable());
				}
				ArrayValues = NodeHelper.q(ArrayValues);
				TextValues = NodeHelper.W(TextValues);
			}
			for (int index = 0; index < Nodes.e(); index++) {
				IDataNode2 node = Writer.Bg();
				if (!sendToOutput) {
					if (IsWriting()) {
						node.SetFlag(true);
					}
					node.RemoveEntry("*");
					node.Attach(Nodes.cf(index));
				}
				// Values collected outside arrays are applied to every row, so document-level
				// fields repeat on each output row.
				KeyEnumerator keys = ArrayValues.GetKeyList();
				while (keys.fo()) {
					string key = (string)keys.fQ();
					// A column with several collected values has each one passed to Rename in list
					// order.
					foreach (string value in ArrayValues.Get(key)) {
						if (sendToOutput) {
							Nodes.cf(index).Rename(key, value);
						}
						else {
							node.Rename(key, value);
						}
					}
				}
				keys = TextValues.GetKeyList();
				while (keys.fo()) {
					string key = (string)keys.fQ();
					if (sendToOutput) {
						Nodes.cf(index).Rename(key, TextValues.Get(key).ToString());
					}
					else {
						node.Rename(key, TextValues.Get(key).ToString());
					}
				}
				// Without Output, Writer.Bt is called per row; with unbatched Output, Output.i
				// receives Writer once per row.
				if (Output == null) {
					Writer.Bt();
				}
				else if (!sendToOutput) {
					Output.i(Writer);
				}
			}
			if (sendToOutput) {
				Output.D(Nodes);
			}
			// Nodes is cleared only in batch mode; otherwise the rows remain, and EndElement
			// builds the next CurrentNode from Nodes.cf(0).
			if (batchSize > 0) {
				Nodes.Clear();
			}
		}
		/// <summary>
		/// Derives a column name from the current position relative to RootKey or RootPath, falling
		/// back to "/". The character loop then maps the separators: a '/' not preceded by a
		/// backslash in the output becomes pathSeparator, and so does '[' unless keepIndexBrackets
		/// is set. ']' is dropped unless keepIndexBrackets is set. For example, "a/b[2]" with
		/// separator '.' becomes "a.b.2".
		/// </summary>
		private string GetColumnName() {
			string name = "/";
			if (IsRootArray) {
				if (RootKey.Length <= KeyBuilder.b()) {
					name = SplitHelper.P(KeyBuilder, RootPath.Length + 1);
				}
			}
			else if (IsInArray) {
				string path = PathBuilder.ToString();
				int rootSlash = RootPath.LastIndexOf('/');
				int lastSlash = path.LastIndexOf('/');
				// A name is taken only when PathBuilder has a slash beyond RootPath's last slash
				// and does not end in a slash.
				if (lastSlash > rootSlash && lastSlash != path.Length - 1) {
					name = SplitHelper.O(path, rootSlash + 1);
					name = SplitHelper.O(name, name.IndexOf('/') + 1);
					// Leading bracketed index segments, each with an optional following slash, are
					// removed one after another.
					if (stripLeadingIndexes) {
						while (name.IndexOf('[') == 0) {
							name = SplitHelper.O(name, name.IndexOf(']') + 1);
							if (name.IndexOf('/') == 0) {
								name = SplitHelper.O(name, 1);
							}
						}
					}
				}
			}
			// The output never holds more characters than name, so a buffer of name's length is
			// enough.
			char[] chars = new char[name.Length];
			int count = 0;
			for (int pos = 0; pos < name.Length; pos++) {
				char ch = name[pos];
				if ((ch == '/' && (count == 0 || chars[count - 1] != '\\')) || (ch == '[' && !keepIndexBrackets)) {
					chars[count] = pathSeparator;
					count++;
				}
				else if (ch != ']' || keepIndexBrackets) {
					chars[count] = ch;
					count++;
				}
			}
			return new string(chars, 0, count);
		}
		/// <summary>
		/// Only a value that both starts and ends with '"' is passed to SplitHelper.k; s must be
		/// non-empty because s[0] is read.
		/// </summary>
		public string Unquote(string s) {
			if (s[0] == '"' && s[s.Length - 1] == '"') {
				return SplitHelper.k(s, 1, s.Length - 1);
			}
			return s;
		}
		public void WriteValue(string s) {
			if (Error != null) {
				return;
			}
			try {
				string value = "";
				// The XML raw format and non-raw values go through CamlHelpers.Mw and Unquote; raw
				// JSON keeps the token text exactly as it arrived.
				if (!capturingRaw || rawFormat.Equals(XmlFormat)) {
					// A JSON null sets HasValue to true, which later makes SetColumn receive null
					// instead of the buffer text; a real value sets it to false.
					if (s.Equals("null")) {
						value = null;
						HasValue = true;
					}
					else {
						value = Unquote(CamlHelpers.Mw(s));
						HasValue = false;
					}
				}
				else if (rawFormat.Equals(JsonFormat)) {
					value = s;
				}
				// When ValueBuffer.b() is positive, valueSeparator goes in first, so repeated
				// values end up separated.
				if (ValueBuffer.b() > 0) {
					ValueBuffer.fV(valueSeparator);
				}
				if (value != null) {
					ValueBuffer.fV(value);
				}
			}
			catch (Exception ex) {
				Error = ex;
			}
		}
		public void WriteStartToken(string s) {
			if (Error != null) {
				return;
			}
			try {
				string templateKey = "";
				// Depth comes from Path.H() minus one; the Path entry at depth - 1 tells whether
				// the token sits directly under "[".
				int depth = Path.H() - 1;
				if (IsInsideArray(depth)) {
					int index = Path.n(depth - 1);
					// Every branch below that pushes offsets is matched by a PopPath in WriteToken
					// under the same conditions; changing one side unbalances the offset lists.
					if (UseXmlAttributes) {
						if (s.Equals("[")) {
							PathOffsets.Add(PathBuilder.b());
							KeyOffsets.Add(KeyBuilder.b());
							IndexOffsets.Add(IndexBuilder.b());
							if (IsInsideNestedArray(depth)) {
								PathBuilder.fV("/");
								KeyBuilder.fV("/");
								IndexBuilder.fV("/");
							}
							PathBuilder.fV("[").fV(index).fV("]");
							KeyBuilder.fV("[i]");
							IndexBuilder.fV("[i]");
						}
						else if (IsInsideNestedArray(depth)) {
							PathOffsets.Add(PathBuilder.b());
							PathBuilder.fV("/").fV("[").fV(index).fV("]");
							KeyOffsets.Add(KeyBuilder.b());
							KeyBuilder.fV("/[i]");
							IndexOffsets.Add(IndexBuilder.b());
							IndexBuilder.fV("/[i]");
						}
						else if (index >= arrayStartIndex && !PathBuilder.ToString().Equals(RootPath)) {
							PathOffsets.Add(PathBuilder.b());
							if (!PathBuilder.ToString().Equals(RootKey)) {
								PathBuilder.fV("[").fV(index).fV("]");
							}
							KeyOffsets.Add(KeyBuilder.b());
							IndexOffsets.Add(IndexBuilder.b());
						}
					}
					if (IsInArray && s.Equals("[")) {
						arrayDepth++;
					}
					// When the array is not the root, the limit is tracked on the parent level, or
					// on this level when a nested "[" opens below the limit.
					if (arrayItemLimit >= 0 && !RootPath.Equals(KeyBuilder.ToString())) {
						limitDepth = depth - 1;
						if (Path.n(limitDepth) < arrayItemLimit && s.Equals("[")) {
							limitDepth = depth;
						}
					}
				}
				else if (!s.Equals("{") && !s.Equals("[")) {
					templateKey = string.Concat(PathBuilder, "/*");
					PathOffsets.Add(PathBuilder.b());
					PathBuilder.fV("/").fV(s);
					KeyOffsets.Add(KeyBuilder.b());
					KeyBuilder.fV("/").fV(s);
					IndexOffsets.Add(IndexBuilder.b());
					IndexBuilder.fV("/").fV(s);
					currentPath = PathBuilder.ToString();
				}
				else {
					if (s.Equals("[")) {
						if (arrayItemLimit >= 0) {
							if ((limitDepth < 0 || Path.n(limitDepth) < arrayItemLimit) && !RootPath.Equals(KeyBuilder.ToString())) {
								limitDepth = depth;
							}
						}
						if (collectArrayPaths) {
							string column = GetColumnName();
							// Each column is recorded once, with whether array mode was on at that
							// moment; the bare separator produced for the root is skipped.
							if (!arrayPaths.ContainsKey(column) && !(column.Length == 1 && column[0] == pathSeparator)) {
								arrayPaths.Put(column, IsInArray);
							}
						}
					}
					if (IsInArray && KeyBuilder.b() >= RootPath.Length) {
						arrayDepth++;
					}
				}
				if (!IsInArray) {
					// Array mode is entered only from outside an array, and a template match takes
					// priority over an attribute match.
					if (TemplatePaths.ContainsKey(templateKey)) {
						LastValueKey = templateKey;
						IndexBuilder.n(0);
						IndexOffsets.Clear();
						IndexOffsets.F((ICollection)PathOffsets);
						IndexOffsets.Add(PathBuilder.b());
						IndexBuilder.fV(templateKey);
						RootPath = KeyBuilder.ToString();
						IsInArray = true;
						repeatElementName = s;
						arrayDepth = 0;
					}
					else if (AttributePaths.ContainsKey(PathBuilder.ToString()) || AttributePaths.ContainsKey(KeyBuilder.ToString())) {
						IsInArray = true;
						repeatElementName = s;
						arrayDepth = 0;
						RootPath = KeyBuilder.ToString();
						PathBuilder.n(0);
						// PathBuilder is rebuilt from KeyBuilder and PathOffsets from KeyOffsets,
						// so later pops in this array follow the key offsets.
						PathBuilder.fV(KeyBuilder);
						PathOffsets.Clear();
						PathOffsets.F((ICollection)KeyOffsets);
					}
				}
				if (SkipPaths.Contains(KeyBuilder.ToString())) {
					IsRootArray = true;
					RootKey = KeyBuilder.ToString();
				}
				// Automatic registration maps the key at depth rawDepth + 1 to its generated
				// column, and only the first time that key is seen.
				if (rawDepth >= 0 && arrayDepth == rawDepth + 1 && !capturingRaw) {
					if (!rawValuePaths.ContainsKey(KeyBuilder.ToString())) {
						rawValuePaths.W(KeyBuilder.ToString(), GetColumnName());
					}
				}
				if (!capturingRaw && IsInArray && rawValuePaths.W() > 0) {
					if (rawValuePaths.ContainsKey(KeyBuilder.ToString()) || rawValuePaths.ContainsKey(IndexBuilder.ToString())) {
						capturingRaw = true;
						// rawStartDepth is the level from which CaptureRaw builds row paths; it
						// moves one level up when the capture came from automatic registration.
						rawStartDepth = depth;
						if (arrayDepth == rawDepth + 1) {
							rawStartDepth--;
						}
						// A fresh builder is created for each captured subtree, so the text of one
						// capture never carries into the next.
						if (rawFormat.Equals(XmlFormat)) {
							rawXml = new XPathXmlBuilder();
							rawXml.SetHeaderEnabled(false);
							rawXml.SetRowMode(true);
						}
						else if (rawFormat.Equals(JsonFormat)) {
							rawJson = new JsonBuilder();
							rawJson.s(true);
							rawJson.O(rawJsonOption);
						}
					}
				}
				// Text still buffered when a container opens is written to the current column
				// first; if PathBuilder ends in ']', the column is cut at its last pathSeparator.
				if (ValueBuffer.b() > 0 && (s.Equals("{") || s.Equals("["))) {
					string column = GetColumnName();
					if (UseXmlAttributes && PathBuilder.R(PathBuilder.b() - 1) == ']') {
						column = SplitHelper.k(column, 0, column.LastIndexOf(pathSeparator));
					}
					SetColumn(column, ValueBuffer.ToString());
				}
				HasValue = true;
			}
			catch (Exception ex) {
				Error = ex;
			}
		}
		public void WriteToken(string s) {
			if (Error != null) {
				return;
			}
			int depth = Path.H() - 1;
			bool overLimit = false;
			// Past the limit, buffered text is discarded and HasValue is set, so nothing is
			// written; the limit is released when "]" closes at limitDepth.
			if (limitDepth >= 0) {
				if (Path.n(limitDepth) >= arrayItemLimit) {
					overLimit = true;
					ValueBuffer.n(0);
					HasValue = true;
				}
				if (s.Equals("]") && depth == limitDepth) {
					limitDepth = -1;
				}
			}
			// "]", "}" and "json" close a level; any other token ends a named value.
			if (s.Equals("]") || s.Equals("}") || s.Equals("json")) {
				if (IsInsideArray(depth)) {
					try {
						// An object that closes right after "[" gets a null column when
						// writeNullObjects is set; a ProviderException from that write is ignored.
						if (writeNullObjects && !overLimit && s.Equals("}") && previousToken.Equals("[")) {
							string column = GetColumnName();
							SetColumn(column, null);
							if (writeRepeatOrder) {
								SetColumn("json:repeatElementOrder", column);
							}
						}
					}
					catch (ProviderException) {
					}
					// Closing a nested array first ends any raw capture and then pops the index
					// segment pushed for it.
					if (UseXmlAttributes && IsInsideNestedArray(depth)) {
						if (capturingRaw) {
							try {
								CaptureRaw(null, false);
							}
							catch (Exception ex) {
								Error = ex;
							}
						}
						PopPath();
					}
					else {
						if (s.Equals("]")) {
							// In delimited mode, the values of an array that ended right after a
							// closing token are written as a single joined column.
							if (pushMode == PushModeDelimited && CamlHelpers.kn(previousValue)) {
								try {
									SetColumn(GetColumnName(), ValueBuffer.ToString());
								}
								catch (Exception ex) {
									Error = ex;
								}
							}
							if (capturingRaw && UseXmlAttributes) {
								try {
									CaptureRaw(null, false);
								}
								catch (Exception ex) {
									Error = ex;
								}
							}
						}
						if (!capturingRaw) {
							try {
								if (EndElement(s)) {
									HasValue = true;
								}
							}
							catch (Exception ex) {
								Error = ex;
							}
						}
						// The same condition that pushed offsets for array items in
						// WriteStartToken decides the pop here.
						if (UseXmlAttributes && (s.Equals("]") || (Path.n(depth - 1) >= arrayStartIndex && !PathBuilder.ToString().Equals(RootPath)))) {
							PopPath();
						}
					}
				}
				else if (depth == 0) {
					try {
						if (EndElement(s)) {
							HasValue = true;
						}
						if (batchSize > 0) {
							FlushNodes();
						}
						PopPath();
					}
					catch (Exception ex) {
						Error = ex;
					}
				}
				if (IsInArray) {
					if (KeyBuilder.b() >= RootPath.Length && (!s.Equals("}") || !IsInsideArray(depth))) {
						arrayDepth--;
					}
				}
				else {
					arrayDepth = -1;
				}
				// Recording the parent entry lets the next value recognize a repeated name at the
				// same depth.
				previousToken = depth > 0 ? Path.h(depth - 1) : "";
				previousDepth = depth - 1;
				previousValue = s;
				if (s.Equals("]")) {
					previousIndex = Path.n(depth);
				}
				else {
					previousIndex = -1;
				}
			}
			else {
				// An empty s takes its token from the Path entry at this depth; a value whose
				// token is "[" is a scalar array item.
				string token = CamlHelpers.kn(s) ? Path.h(depth) : s;
				bool isArrayValue = CamlHelpers.kn(s) && token.Equals("[");
				string path = PathBuilder.ToString();
				string key = KeyBuilder.ToString();
				if (overLimit) {
					if (!isArrayValue) {
						PopPath();
						previousToken = token;
						previousDepth = depth;
					}
					else {
						previousToken = depth > 0 ? Path.h(depth - 1) : "";
						previousDepth = depth - 1;
					}
					previousValue = s;
				}
				else {
					// Column lookups are tried in priority order: ElementNames by path,
					// AttributeNames by key, ValueAliases, indexed element paths, root-array
					// elements, template index paths, and finally a generated name when
					// ForceRootElement is set.
					try {
						string column = null;
						if (ElementNames.ContainsKey(path)) {
							if (!(pushMode == PushModeDelimited && CamlHelpers.kn(s))) {
								column = AddArrayValue(path, isArrayValue);
							}
						}
						else if (AttributeNames.ContainsKey(key)) {
							// A name that repeats at the same depth is skipped. Outside array
							// mode, the value goes into ArrayValues, and column is cleared so that
							// nothing is written now.
							if (previousDepth != depth || !previousToken.Equals(s)) {
								column = (string)AttributeNames.q(key);
								if (!IsInArray) {
									if (!ArrayValues.ContainsKey(column)) {
										ArrayValues.Put(column, new ItemCursor<string>());
									}
									else if (isArrayValue && pushMode == PushModeDelimited) {
										ArrayValues.Get(column).Clear();
									}
									ArrayValues.Get(column).Add(ValueBuffer.ToString());
									column = null;
								}
							}
						}
						else if (ValueAliases.ContainsKey(currentPath) || (ValueAliases.ContainsKey(key) && !excludedAliases.ContainsKey(key))) {
							// Alias values are appended, separated by valueSeparator, to the text
							// kept for the current mode: root array, object in array mode, or
							// document level. EndElement and FlushNodes write them later.
							if (previousDepth != depth || !previousToken.Equals(s) || (pushMode == PushModeDelimited && previousValue.Equals("]"))) {
								column = (string)ValueAliases.q(currentPath);
								if (CamlHelpers.kn(column)) {
									column = (string)ValueAliases.q(key);
								}
								if (!(isArrayValue && pushMode == PushModeDelimited)) {
									if (IsRootArray) {
										if (ArrayTextValues.ContainsKey(column)) {
											ArrayTextValues.Get(column).fV(valueSeparator).fV(ValueBuffer.ToString());
										}
										else {
											ArrayTextValues.Put(column, new SqlTextBuilder2(ValueBuffer.ToString()));
										}
									}
									else if (IsInArray) {
										if (ObjectValues.ContainsKey(column)) {
											ObjectValues.Get(column).fV(valueSeparator).fV(ValueBuffer.ToString());
										}
										else {
											ObjectValues.Put(column, new SqlTextBuilder2(ValueBuffer.ToString()));
										}
									}
									else {
										if (TextValues.ContainsKey(column)) {
											TextValues.Get(column).fV(valueSeparator).fV(ValueBuffer.ToString());
										}
										else {
											TextValues.Put(column, new SqlTextBuilder2(ValueBuffer.ToString()));
										}
									}
								}
								column = null;
							}
						}
						else if (isArrayValue && ElementNames.ContainsKey(string.Concat(path, "[", Path.n(depth), "]"))) {
							column = AddArrayValue(string.Concat(path, "[", Path.n(depth), "]"), isArrayValue);
						}
						else if (isArrayValue && ElementNames.ContainsKey(string.Concat(key, "[", Path.n(depth), "]"))) {
							column = AddArrayValue(string.Concat(key, "[", Path.n(depth), "]"), isArrayValue);
						}
						else if (IsRootArray && ElementNames.ContainsKey(key)) {
							column = (string)ElementNames.q(key);
						}
						else if (IsInArray && !CamlHelpers.kn(LastValueKey) && ElementNames.ContainsKey(IndexBuilder.ToString())) {
							column = AddArrayValue(IndexBuilder.ToString(), isArrayValue);
						}
						else if (ForceRootElement && IsInArray && !capturingRaw) {
							column = GetColumnName();
							if (!token.Equals("[")) {
								// A positive parent index is removed from the end of the generated
								// name; SuffixBuilder holds pathSeparator followed by that index,
								// and its b() sets how much is cut.
								int parentIndex = Path.n(depth - 1);
								if (parentIndex > 0) {
									SuffixBuilder.n(0);
									SuffixBuilder.fV(pathSeparator).fV(parentIndex);
									column = SplitHelper.k(column, 0, column.Length - SuffixBuilder.b());
								}
							}
						}
						if (capturingRaw) {
							CaptureRaw(s, isArrayValue);
						}
						else if (!CamlHelpers.kn(column)) {
							if (pushMode == PushModeDelimited) {
								// Delimited mode skips empty names and a repeat that follows "]"
								// with no value, so a joined array is not written a second time.
								if (!CamlHelpers.kn(s) && !(HasValue && previousDepth == depth && previousToken.Equals(s) && previousValue.Equals("]"))) {
									SetColumn(column, HasValue ? null : ValueBuffer.ToString());
									if (writeRepeatOrder) {
										SetColumn("json:repeatElementOrder", column);
									}
								}
							}
							else {
								// With the index mode, an array item's column carries its
								// position: "tags", separator '.' and Path.n(depth) of 2 give
								// "tags.2".
								if (isArrayValue && pushMode == PushModeWithIndex) {
									column = string.Concat(column, pathSeparator, Path.n(depth));
								}
								if (isArrayValue || previousDepth != depth || !previousToken.Equals(s) || token.Equals(previousValue)) {
									SetColumn(column, HasValue ? null : ValueBuffer.ToString());
									if (writeRepeatOrder) {
										SetColumn("json:repeatElementOrder", column);
									}
								}
							}
						}
						// A value whose name is the token itself also gets the root checks in
						// EndElement.
						if (token.Equals(s)) {
							EndElement(s);
						}
					}
					catch (Exception ex) {
						Error = ex;
					}
					// In delimited or index mode, an unnamed array item keeps ValueBuffer, so the
					// next item is added after valueSeparator.
					if (!s.Equals("") || capturingRaw || pushMode == PushModeEachEntry) {
						ValueBuffer.n(0);
						HasValue = true;
					}
					// Only named values pushed a path segment, so scalar array items do not pop.
					if (!isArrayValue) {
						PopPath();
						previousToken = token;
						previousDepth = depth;
					}
					else {
						previousToken = depth > 0 ? Path.h(depth - 1) : "";
						previousDepth = depth - 1;
					}
					previousValue = s;
				}
			}
		}
		/// <summary>
		/// Outside array mode, the value is stored in ArrayValues and null is returned so the
		/// caller writes nothing; in delimited mode an array value first clears the list. Inside
		/// array mode, the column name is returned for the caller to write.
		/// </summary>
		private string AddArrayValue(string key, bool isArrayValue) {
			string column = (string)ElementNames.q(key);
			if (!IsInArray) {
				if (!ArrayValues.ContainsKey(column)) {
					ArrayValues.Put(column, new ItemCursor<string>());
				}
				else if (isArrayValue && pushMode == PushModeDelimited) {
					ArrayValues.Get(column).Clear();
				}
				ArrayValues.Get(column).Add(ValueBuffer.ToString());
				column = null;
			}
			return column;
		}
		private bool IsInsideArray(int depth) {
			return depth >= 1 && Path.h(depth - 1).Equals("[");
		}
		private bool IsInsideNestedArray(int depth) {
			return depth >= 2 && Path.h(depth - 2).Equals("[");
		}
		/// <summary>
		/// Writes into CurrentArrayNode in root-array mode and into CurrentNode otherwise. A name
		/// without a colon gets NamespacePrefix, so "title" with prefix "ns" becomes "ns:title",
		/// while "json:repeatElementOrder" stays as it is. Every call also resets ValueBuffer and
		/// sets HasValue.
		/// </summary>
		private void SetColumn(string name, string value) {
			IDataNode2 node = CurrentNode;
			if (IsRootArray) {
				node = CurrentArrayNode;
			}
			if (!IsWriting()) {
				// Outside writing mode, names pass through CamlHelpers.kZ before the prefix is
				// applied.
				name = CamlHelpers.kZ(name);
			}
			if (!CamlHelpers.kn(NamespacePrefix) && !name.Contains(":")) {
				if (padArrayColumns) {
					PadColumn(node, NamespacePrefix + ":" + name);
				}
				node.Rename(NamespacePrefix + ":" + name, value);
			}
			else {
				if (padArrayColumns) {
					PadColumn(node, name);
				}
				node.Rename(name, value);
			}
			ValueBuffer.n(0);
			HasValue = true;
		}
		/// <summary>
		/// Pads a column of an object inside an array up to that object's position, so earlier
		/// items without this column still line up. A column directly under the root is never
		/// padded. For example, with a start of 2 and an item index of 4, Rename is called for
		/// positions 2 and 3, with null while writing and an empty string otherwise.
		/// </summary>
		private void PadColumn(IDataNode2 node, string name) {
			if (IsRootArray) {
				if (PathBuilder.ToString().Equals(RootKey + "/" + SplitHelper.O(name, name.IndexOf(pathSeparator) + 1))) {
					return;
				}
			}
			else if (PathBuilder.ToString().Equals(RootPath + "/" + name)) {
				return;
			}
			int parent = Path.H() - 2;
			if (Path.h(parent).Equals("{") && IsInsideArray(parent)) {
				int index = Path.n(parent - 1);
				int start;
				if (IsWriting()) {
					start = node.ValueAt(node.IndexOf(name));
				}
				else {
					start = node.CountOf(name);
				}
				for (int pos = start; pos < index; pos++) {
					if (IsWriting()) {
						node.Rename(name, null);
					}
					else {
						node.Rename(name, "");
					}
				}
			}
		}
		/// <summary>
		/// Returns true only when KeyBuilder equals RootPath or RootKey, after handing the finished
		/// object to Nodes or PendingNodes; any other key leaves all state unchanged.
		/// </summary>
		private bool EndElement(string s) {
			string key = KeyBuilder.ToString();
			KeyEnumerator keys;
			if (key.Equals(RootPath)) {
				if (IsWriting()) {
					ObjectValues = NodeHelper.W(ObjectValues);
				}
				keys = ObjectValues.GetKeyList();
				while (keys.fo()) {
					string column = (string)keys.fQ();
					SetColumn(column, ObjectValues.Get(column).ToString());
				}
				ObjectValues.Clear();
				// Array mode ends only when the closing token is non-empty and PathBuilder ends
				// with it.
				if (PathBuilder.ToString().EndsWith(s) && !CamlHelpers.kn(s)) {
					IsInArray = false;
				}
				// Root-array nodes queued earlier are merged, each into a new row seeded from
				// CurrentNode, passing CurrentNode first and the queued node second to
				// CamlHelpers.S; the queue is then replaced with an empty list.
				if (PendingNodes.e() > 0) {
					if (writeRepeatName) {
						CurrentNode.AddEntry("json:repeatElementName", repeatElementName);
					}
					ItemEnumerator<IDataNode2> pending = PendingNodes.a();
					try {
						while (pending.MoveNext()) {
							IDataNode2 arrayNode = pending.Current;
							IDataNode2 row = NodeHelper.G(Writer, CurrentNode, IsWriting());
							CamlHelpers.S(CurrentNode, row, false);
							CamlHelpers.S(arrayNode, row, false);
							Nodes.Add(row);
						}
					}
					finally {
						if (pending != null) {
							((IDisposable)pending).Dispose();
						}
					}
					PendingNodes = new ItemList<IDataNode2>();
				}
				else if ((IsInArray || NodeHelper.D(CurrentNode, IsWriting())) && (CamlHelpers.kn(LastValueKey) || !string.Concat(RootPath, "/*").Equals(LastValueKey))) {
					if (writeRepeatName) {
						CurrentNode.AddEntry("json:repeatElementName", repeatElementName);
					}
					Nodes.Add(CurrentNode);
				}
				// A batch is flushed the moment Nodes holds exactly batchSize rows.
				if (batchSize > 0 && Nodes.e() == batchSize) {
					FlushNodes();
				}
				if (Nodes.e() > 0) {
					CurrentNode = NodeHelper.G(Writer, Nodes.cf(0), IsWriting());
				}
				else {
					CurrentNode = NodeHelper.G(Writer, CurrentNode, IsWriting());
				}
				return true;
			}
			if (key.Equals(RootKey)) {
				if (IsWriting()) {
					ArrayTextValues = NodeHelper.W(ArrayTextValues);
				}
				keys = ArrayTextValues.GetKeyList();
				while (keys.fo()) {
					string column = (string)keys.fQ();
					SetColumn(column, ArrayTextValues.Get(column).ToString());
				}
				ArrayTextValues.Clear();
				// Root-array mode ends when the key ends with the closing token; the node is
				// queued for the merge at RootPath and a new CurrentArrayNode follows.
				if (key.EndsWith(s)) {
					IsRootArray = false;
					RootKey = "";
				}
				if (IsRootArray || NodeHelper.D(CurrentArrayNode, IsWriting())) {
					PendingNodes.Add(CurrentArrayNode);
					CurrentArrayNode = NodeHelper.G(Writer, CurrentArrayNode, IsWriting());
				}
				return true;
			}
			return false;
		}
		/// <summary>
		/// Adds one value to the raw builder and closes the capture when the registered path is
		/// reached. Called with a null s, it only checks for that end.
		/// </summary>
		private void CaptureRaw(string s, bool isArrayValue) {
			int depth = Path.H() - 1;
			// A name that repeats at the same depth after a "]" close adds no new entry.
			if (s != null && (previousDepth != depth || !previousToken.Equals(s) || previousIndex < 0)) {
				RowBuffer.n(0);
				// The row path skips "{" levels, turns "[" into "/Row" unless it is the last level
				// without a "[" directly above, writes names as "/name" with "~empty~" for empty
				// names, and appends "[n]" for a positive Path.n. For example, entries "items",
				// "[", "{", "sku" with Path.n of 2 at the "[" level give "/items/Row[2]/sku".
				for (int level = rawStartDepth; level <= depth; level++) {
					if (!Path.h(level).Equals("{")) {
						if (Path.h(level).Equals("[")) {
							if (level != depth || Path.h(level - 1).Equals("[")) {
								RowBuffer.fV("/Row");
							}
						}
						else {
							RowBuffer.fV("/");
							if (CamlHelpers.kn(Path.h(level))) {
								RowBuffer.fV("~empty~");
							}
							else {
								RowBuffer.fV(Path.h(level));
							}
						}
						if (Path.n(level) > 0) {
							RowBuffer.fV("[").fV(Path.n(level)).fV("]");
						}
					}
				}
				if (rawFormat.Equals(XmlFormat)) {
					rawXml.AddValue(RowBuffer.ToString(), ValueBuffer.ToString());
				}
				else if (rawFormat.Equals(JsonFormat)) {
					// Scalar array items in JSON get a "[0]" suffix unless the path already ends
					// in ']'.
					if (isArrayValue) {
						if (!RowBuffer.ToString().EndsWith("]")) {
							RowBuffer.fV("[0]");
						}
						rawJson.Q(RowBuffer.ToString(), ValueBuffer.ToString());
					}
					else if (previousValue.Equals("]") && previousToken.Equals(s)) {
						rawJson.Q(RowBuffer.ToString() + "[0]", HasValue ? null : ValueBuffer.ToString());
					}
					else if (previousValue.Equals("}") && previousToken.Equals(s)) {
						rawJson.Q(RowBuffer.ToString(), HasValue ? null : ValueBuffer.ToString());
					}
					else {
						rawJson.Q(RowBuffer.ToString(), ValueBuffer.ToString());
					}
				}
			}
			string key = KeyBuilder.ToString();
			string indexKey = IndexBuilder.ToString();
			// Reaching the registered key or index path with a non-array value writes the builder
			// text to the mapped column, with the key match taking precedence, and ends the
			// capture.
			if (IsInArray && !isArrayValue && (rawValuePaths.ContainsKey(key) || rawValuePaths.ContainsKey(indexKey))) {
				if (rawFormat.Equals(XmlFormat)) {
					if (rawValuePaths.ContainsKey(key)) {
						SetColumn((string)rawValuePaths.q(key), rawXml.ToString());
					}
					else {
						SetColumn((string)rawValuePaths.q(indexKey), rawXml.ToString());
					}
				}
				else if (rawFormat.Equals(JsonFormat)) {
					if (rawValuePaths.ContainsKey(key)) {
						SetColumn((string)rawValuePaths.q(key), rawJson.ToString());
					}
					else {
						SetColumn((string)rawValuePaths.q(indexKey), rawJson.ToString());
					}
				}
				capturingRaw = false;
			}
		}
		/// <summary>
		/// Every builder goes back to the last offset saved for it, and that offset is removed; at
		/// least one push must come before each call.
		/// </summary>
		private void PopPath() {
			int last = PathOffsets.F() - 1;
			PathBuilder.n(PathOffsets.a(last));
			PathOffsets.G(last);
			last = KeyOffsets.F() - 1;
			KeyBuilder.n(KeyOffsets.a(last));
			KeyOffsets.G(last);
			last = IndexOffsets.F() - 1;
			IndexBuilder.n(IndexOffsets.a(last));
			IndexOffsets.G(last);
			currentPath = PathBuilder.ToString();
		}
		public static string NormalizePath(string s) {
			return ConvertPathSegments(s, false);
		}
		/// <summary>
		/// Converts a path starting with '$' into a slash path; any other string is returned
		/// unchanged. A '.' outside quotes writes a single '/', quotes toggle quoting and are
		/// dropped, and a bracketed quoted key becomes a '/' segment unless keepBrackets is set, in
		/// which case the brackets stay and a "/" goes between adjacent bracket pairs.
		/// </summary>
		public static string ConvertPathSegments(string s, bool keepBrackets) {
			if (s.IndexOf('$') != 0) {
				return s;
			}
			s = SplitHelper.O(s, 1);
			SqlTextBuilder2 result = new SqlTextBuilder2("/");
			bool inQuotes = false;
			char previous = '/';
			for (int pos = 0; pos < s.Length; pos++) {
				char ch = s[pos];
				if (ch == '.') {
					if (inQuotes) {
						result.fV(".");
					}
					else if (result.R(result.b() - 1) != '/') {
						result.fV("/");
					}
				}
				else if (ch == '[') {
					if (s[pos + 1] != '\'') {
						result.fV("[");
					}
					else if (keepBrackets) {
						if (pos > 1 && s[pos - 1] == ']') {
							result.fV("/");
						}
						result.fV("[");
					}
					else if (result.R(result.b() - 1) != '/') {
						result.fV("/");
					}
				}
				else if (ch == '\'') {
					inQuotes = !inQuotes;
				}
				else if (ch == ']') {
					if (previous != '\'' || keepBrackets) {
						result.fV(']');
					}
				}
				else {
					result.fV(ch);
				}
				previous = ch;
			}
			return result.ToString();
		}
		/// <summary>
		/// These three callbacks ignore their arguments and change no state.
		/// </summary>
		public void WriteNamedValue(int s, string z) {
		}
		public void H(string s) {
		}
		public void Y(string s) {
		}
		/// <summary>
		/// Format names compared with rawFormat; any other value leaves raw capture producing no
		/// text.
		/// </summary>
		public static string XmlFormat = "xml";
		public static string JsonFormat = "json";
		public static string PushEachEntry = "pusheachentry";
		public static string PushAsDelimited = "pushasdelimited";
		public static string PushWithIndex = "pushwithindex";
		/// <summary>
		/// Numeric values compared with pushMode.
		/// </summary>
		private static int PushModeEachEntry = 0;
		private static int PushModeDelimited = 1;
		private static int PushModeWithIndex = 2;
	}
}

/*
 * Turns a stream of JSON tokens into rows of named columns. HandleStartToken, AppendValue and
 * HandleEndToken build three path buffers: a concrete path with item indexes, an element path with
 * [i] placeholders, and a wildcard-relative path. Length stacks let PopPath rewind all three
 * buffers together. When the element path reaches a configured included, wildcard or structured
 * root, scalar values are written into CurrentNode or BackupNode. CompleteRow then queues finished
 * rows in PendingNodes, and EmitRows hands them to the context or Handler. ConvertWithPaths runs
 * Configure, ApplyPrefix and Flush in that order. Exceptions raised inside token handlers are
 * parked in Error and rethrown by ThrowIfError.
 */
using System;
using System.Collections;
namespace FacebookConnector {
	internal class JsonBase : ConverterBase {
		/// <summary>
		/// Column names keyed by paths resolved with keepTrailingIndex true. HandleEndToken matches
		/// them against CurrentPathBuffer and the element path, including forms with an explicit
		/// [n] suffix.
		/// </summary>
		protected internal CaseInsensitiveMap ElementPaths;
		/// <summary>
		/// Row that SetColumn fills while HasArrayRoot is false; CompleteRow replaces it after each
		/// finished row.
		/// </summary>
		protected internal ColumnInfo CurrentNode;
		/// <summary>
		/// Row that SetColumn fills while HasArrayRoot is true; CompleteRow moves it into
		/// SavedNodes when the structured object closes.
		/// </summary>
		protected internal ColumnInfo BackupNode;
		/// <summary>
		/// Element path ([i] form) at which the current included or wildcard root was entered.
		/// CompleteRow finishes a row when ElementPathBuffer equals it again.
		/// </summary>
		protected internal string ArrayRootPath;
		/// <summary>
		/// Element path of a registered structured path that has been entered; reset to "" when
		/// that object ends.
		/// </summary>
		protected internal string ObjectRootPath;
		protected internal string WildcardPath;
		private XmlBuffer xmlBuffer;
		private JsonBuffer jsonBuffer;
		protected internal ActionContext Context;
		internal NodeTracker Tracker;
		protected internal ServiceBase Handler;
		/// <summary>
		/// First exception caught in a token handler; while set, every handler returns at once and
		/// later ThrowIfError calls rethrow it.
		/// </summary>
		protected internal System.Exception Error;
		protected internal string TextEncoding = "utf-8";
		/// <summary>
		/// One of ModeEachEntry, ModeDelimited or ModeIndexed, chosen by SetPushMode; it controls
		/// how scalar values inside arrays become columns.
		/// </summary>
		private int pushMode = ModeEachEntry;
		/// <summary>
		/// Element paths mapped to column names by SetNameMap. Outside an array the value goes to
		/// ElementValues; inside one the mapped name is passed to SetColumn.
		/// </summary>
		protected internal CaseInsensitiveMap RenamedKeys = new CaseInsensitiveMap();
		/// <summary>
		/// Values found outside any root, keyed by column; each list may hold several values.
		/// EmitRows adds every value to every emitted row.
		/// </summary>
		protected internal ConnectionDictionary<string, ItemList<string>> ElementValues = new ConnectionDictionary<string, ItemList<string>>();
		/// <summary>
		/// Resolved paths whose start token opens a root; Configure falls back to "/json" when no
		/// paths are given.
		/// </summary>
		protected internal ConnectionDictionary<string, string> IncludedPaths = new ConnectionDictionary<string, string>();
		protected internal ConnectionDictionary<string, string> StructuredPaths = new ConnectionDictionary<string, string>();
		protected internal ConnectionDictionary<string, string> WildcardMap = new ConnectionDictionary<string, string>();
		/// <summary>
		/// Element path to column name; values are joined with delimiter into one of the three
		/// pending buffer maps, chosen by the current mode.
		/// </summary>
		internal CaseInsensitiveMap KeyedPathMap = new CaseInsensitiveMap();
		private string delimiter = ",";
		/// <summary>
		/// Element or array path to column name. Once entered inside a root, the whole subtree is
		/// serialized into one column instead of split into columns.
		/// </summary>
		private CaseInsensitiveMap aggregatePaths = new CaseInsensitiveMap();
		private string outputFormat = JsonMode;
		private bool jsonBufferOption = true;
		private bool rootMode = false;
		public bool KeepEmptyArrays = true;
		protected internal bool ArrayIndexing = true;
		private char separator = '_';
		protected internal string ElementPrefix = null;
		private bool stripLeadingIndexes = false;
		private bool emitEmptyArrayItems = false;
		private bool padMissingValues = false;
		private bool trackArrayColumns = false;
		private bool recordElementOrder = true;
		/// <summary>
		/// Negative disables automatic aggregation. Otherwise containers at relativeDepth
		/// aggregateDepth + 1 are registered in aggregatePaths as they are met.
		/// </summary>
		private int aggregateDepth = -1;
		/// <summary>
		/// Negative disables item limiting; see limitDepth.
		/// </summary>
		private int maxItems = -1;
		private bool sortColumns = true;
		/// <summary>
		/// Positive values make CompleteRow and the root close emit rows in groups; the default -1
		/// leaves emission to Flush.
		/// </summary>
		private int batchSize = -1;
		protected internal ColumnList<ColumnInfo> PendingNodes = new ColumnList<ColumnInfo>();
		/// <summary>
		/// BackupNode snapshots from structured objects; at the next array-root completion each is
		/// merged with CurrentNode into its own row.
		/// </summary>
		protected internal ColumnList<ColumnInfo> SavedNodes = new ColumnList<ColumnInfo>();
		/// <summary>
		/// Text of the scalar (or delimiter-joined scalars) waiting for a column; SetColumn and
		/// value ends clear it.
		/// </summary>
		protected internal StringAppender ValueBuffer = new StringAppender();
		protected internal bool LastValueNull = true;
		/// <summary>
		/// Concrete path such as /json/data[1]/name, rebased to the element path when a root is
		/// entered.
		/// </summary>
		protected internal StringAppender CurrentPathBuffer = new StringAppender(1024);
		/// <summary>
		/// Same path with array items written as [i]; this is the form matched against
		/// IncludedPaths, RenamedKeys and aggregatePaths.
		/// </summary>
		protected internal StringAppender ElementPathBuffer = new StringAppender(1024);
		/// <summary>
		/// Element-style path that is restarted at the wildcard text when a wildcard root opens.
		/// </summary>
		protected internal StringAppender ArrayPathBuffer = new StringAppender(1024);
		/// <summary>
		/// Each push stores the buffer length before appending. Every push adds to all three stacks
		/// so that PopPath, which pops all three, stays aligned.
		/// </summary>
		protected internal ItemList<int> PathLengthStack = new ItemList<int>();
		protected internal ItemList<int> ElementLengthStack = new ItemList<int>();
		protected internal ItemList<int> ArrayLengthStack = new ItemList<int>();
		/// <summary>
		/// Set when an included or wildcard root is entered; cleared by CompleteRow when the token
		/// closing the root ends the concrete path.
		/// </summary>
		protected internal bool IsInsideArray = false;
		/// <summary>
		/// Set while inside a registered structured path; SetColumn then writes to BackupNode.
		/// </summary>
		protected internal bool HasArrayRoot = false;
		/// <summary>
		/// Delimited values from KeyedPathMap collected outside any root; EmitRows adds them to
		/// every row.
		/// </summary>
		internal ConnectionDictionary<string, StringAppender> PendingValueBuffers = new ConnectionDictionary<string, StringAppender>();
		/// <summary>
		/// Delimited values collected inside an array root; written to the row when CompleteRow
		/// reaches ArrayRootPath.
		/// </summary>
		internal ConnectionDictionary<string, StringAppender> PendingElementBuffers = new ConnectionDictionary<string, StringAppender>();
		/// <summary>
		/// Delimited values collected inside a structured object; written when CompleteRow reaches
		/// ObjectRootPath.
		/// </summary>
		internal ConnectionDictionary<string, StringAppender> PendingArrayBuffers = new ConnectionDictionary<string, StringAppender>();
		private bool isAggregating = false;
		/// <summary>
		/// Tracker depth where aggregation began; WriteAggregateValue builds value paths from this
		/// level down.
		/// </summary>
		private int aggregateStartDepth = 0;
		/// <summary>
		/// Both start as "~" so the first comparisons with "[", "{" or an empty token do not match.
		/// </summary>
		private string previousContainer = "~";
		private string previousToken = "~";
		/// <summary>
		/// Index reported at the depth of the last "]" end, or -1 after any other end token.
		/// </summary>
		private int lastArrayIndex = -1;
		/// <summary>
		/// Non-nested items with an index below this (that is, item 0) get no [n] suffix. This
		/// matches ResolvePath dropping [0].
		/// </summary>
		private int minIndex = 1;
		private ConnectionDictionary<string, bool> arrayColumns = new ConnectionDictionary<string, bool>();
		/// <summary>
		/// Container depth below the current root; -1 outside a root.
		/// </summary>
		private int relativeDepth = -1;
		private string rootToken = "";
		/// <summary>
		/// Depth whose item counter is compared with maxItems; -1 when no limit is active.
		/// </summary>
		private int limitDepth = -1;
		/// <summary>
		/// Scratch space used to measure the separator-plus-index suffix trimmed from default
		/// column names.
		/// </summary>
		internal StringAppender IndexBuffer = new StringAppender();
		/// <summary>
		/// Scratch space for the value path that WriteAggregateValue builds.
		/// </summary>
		internal StringAppender DeferredPathBuffer = new StringAppender();
		/// <summary>
		/// A null context is rejected because every row, including the two working nodes, is
		/// created from it.
		/// </summary>
		public JsonBase(ActionContext context) {
			if (context == null) {
				throw new DateException("JsonBase", "The context must be specified for JsonBase to create items.");
			}
			Context = context;
			CurrentNode = context.Fd();
			BackupNode = context.Fd();
			if (IsRootMode()) {
				SetRootMode(true);
			}
		}
		/// <summary>
		/// Wraps a single path in a list and delegates.
		/// </summary>
		public void ConvertSingle(string input, CaseInsensitiveMap columnMap, string path, bool keepEmptyArrays) {
			ColumnList<string> paths = new ColumnList<string>();
			paths.Add(path);
			ConvertWithPaths(input, columnMap, paths, keepEmptyArrays);
		}
		/// <summary>
		/// Order matters: Configure builds the tracker and path tables that ApplyPrefix feeds, and
		/// Flush emits the last row and rethrows any parked error.
		/// </summary>
		public void ConvertWithPaths(string input, CaseInsensitiveMap columnMap, ColumnList<string> paths, bool keepEmptyArrays) {
			Configure(columnMap, paths, keepEmptyArrays);
			ApplyPrefix(input);
			Flush();
		}
		/// <summary>
		/// Creates a fresh NodeTracker on every call, so parsing state from earlier input is not
		/// reused. ElementPaths is rebuilt from columnMap.
		/// </summary>
		public void Configure(CaseInsensitiveMap columnMap, ColumnList<string> paths, bool keepEmptyArrays) {
			Tracker = new NodeTracker(this, this);
			Tracker.V(false);
			Tracker.t(false);
			KeepEmptyArrays = keepEmptyArrays;
			ElementPaths = MapKeys(columnMap, true);
			// With no paths, "/json" is added to IncludedPaths, so the document root itself
			// becomes the row root.
			if (paths.i() == 0) {
				IncludedPaths.o("/json", "/json");
			} else {
				ConnectionDictionary<string, string> included = new ConnectionDictionary<string, string>();
				Cursor<string> cursor = paths.k();
				try {
					while (cursor.MoveNext()) {
						string path = cursor.Current;
						if (path.EndsWith("/*")) {
							WildcardMap.o(path, path);
						} else {
							string normalized = NormalizePath(path);
							included.o(normalized, normalized);
						}
					}
				} finally {
					if (cursor != null) {
						((IDisposable)cursor).Dispose();
					}
				}
				// The resolved set replaces IncludedPaths rather than being added to it.
				IncludedPaths = included;
			}
			Tracker.y(true);
		}
		/// <summary>
		/// Any error parked by earlier input is raised before more input is fed to the tracker.
		/// </summary>
		public void ApplyPrefix(string input) {
			ThrowIfError();
			Tracker.E(input);
		}
		/// <summary>
		/// The in-progress row is queued only when NodeFactory.h accepts it; then all pending rows
		/// are emitted.
		/// </summary>
		public void Flush() {
			ThrowIfError();
			if (NodeFactory.h(CurrentNode, rootMode)) {
				PendingNodes.Add(CurrentNode);
			}
			EmitRows();
		}
		public void SetRootMode(bool value) {
			CurrentNode.Fd(value);
			BackupNode.Fd(value);
			rootMode = value;
		}
		public bool IsRootMode() {
			return rootMode;
		}
		/// <summary>
		/// Case-insensitive; any unrecognised mode falls back to each-entry.
		/// </summary>
		public void SetPushMode(string mode) {
			if (mode.ToLower().Equals(PushAsDelimited)) {
				pushMode = ModeDelimited;
			} else if (mode.ToLower().Equals(PushWithIndex)) {
				pushMode = ModeIndexed;
			} else {
				pushMode = ModeEachEntry;
			}
		}
		public void RegisterStructuredPath(string path) {
			string normalized = NormalizePath(path);
			StructuredPaths.o(normalized, normalized);
		}
		public void SetNameMap(CaseInsensitiveMap map) {
			RenamedKeys = MapNames(map);
		}
		public string NormalizePath(string path) {
			return ResolvePath(path, false);
		}
		/// <summary>
		/// Rewrites a user path into the internal form. '.' and '\' become '/'; a '/' right after a
		/// '/' is dropped; bracket text accepted by StringHelper.DV or equal to "i" stays
		/// bracketed, and other bracket text becomes a /segment with quotes trimmed. A leading
		/// "/json" is added unless present (case-insensitive), and a trailing '/' is removed. So
		/// "a.b[i]" becomes "/json/a/b[i]". Empty input returns "" without the prefix.
		/// </summary>
		public string ResolvePath(string path, bool keepTrailingIndex) {
			if (path.Length <= 0) {
				return "";
			}
			StringAppender result = new StringAppender();
			StringAppender index = new StringAppender();
			bool inIndex = false;
			for (int i = 0; i < path.Length; i++) {
				char ch = path[i];
				if (ch == '[') {
					inIndex = true;
					index.X(0);
				} else if (ch == ']') {
					inIndex = false;
					// Keeping [i] lets user paths match ElementPathBuffer, which writes array
					// items as [i].
					if (StringHelper.DV(index.ToString()) || index.ToString().ToLower().Equals("i")) {
						result.Append("[").Append(index.ToString()).Append("]");
					} else {
						result.Append("/").Append(index.ToString().Trim('\'', '"'));
					}
					index.X(0);
				} else if (inIndex) {
					index.Append(ch);
				} else if (ch == '\\' || ch == '.') {
					result.Append("/");
				} else if (i > 0 && ch == '/' && path[i - 1] == '/') {
					continue;
				} else {
					result.Append(ch);
				}
			}
			path = result.ToString();
			if (!path.StartsWith("/")) {
				path = "/" + path;
			}
			if (!path.ToLower().StartsWith("/json")) {
				path = "/json" + path;
			}
			if (path.EndsWith("/")) {
				path = StringOps.Substring(path, 0, path.Length - 1);
			}
			// Removes redundant [0] segments. Example: /json/data[0]/id finds [0] at 10; character
			// 13 is '/' and 14 is 'i', neither '[', and characters 9 and 8 are not ']'. So the
			// index is dropped, giving /json/data/id.
			int start = 0;
			int position = path.IndexOf("[0]");
			result.X(0);
			while (position > 0) {
				result.Append(StringOps.Substring(path, start, position));
				bool dropIndex;
				// [0] is kept when it is the final segment and keepTrailingIndex is set, when
				// another bracket follows directly, or when it follows a ']' (an index of an
				// index).
				if ((!keepTrailingIndex || path.Length != position + 3)
					&& (position + 4 >= path.Length || path[position + 3] != '[' && path[position + 4] != '[')) {
					dropIndex = position < 2 || path[position - 1] != ']' && path[position - 2] != ']';
				} else {
					dropIndex = false;
				}
				if (!dropIndex) {
					result.Append("[0]");
				}
				start = position + 3;
				position = path.IndexOf("[0]", start);
				if (position < 0) {
					result.Append(StringOps.Substring(path, start));
				}
			}
			// result was reset before the loop and is written only inside it, so without any [0]
			// the earlier path is returned.
			if (result.D() > 0) {
				path = result.ToString();
			}
			return path;
		}
		public CaseInsensitiveMap MapNames(CaseInsensitiveMap map) {
			return MapKeys(map, false);
		}
		/// <summary>
		/// A null map yields an empty map. Only keys are resolved; column names are copied
		/// unchanged.
		/// </summary>
		public CaseInsensitiveMap MapKeys(CaseInsensitiveMap map, bool keepTrailingIndex) {
			CaseInsensitiveMap result = new CaseInsensitiveMap();
			if (map == null) {
				return result;
			}
			KeyEnumerator keys = map.C();
			while (keys.Fu()) {
				string key = (string)keys.Fm();
				string value = (string)map.t(key);
				result.y(ResolvePath(key, keepTrailingIndex), value);
			}
			return result;
		}
		public void SetHandler(ServiceBase handler) {
			Handler = handler;
		}
		public void SetPathFilters(CaseInsensitiveMap filters) {
			aggregatePaths = MapNames(filters);
		}
		/// <summary>
		/// Case-insensitive; values other than "json" or "xml" are ignored and the previous format
		/// stays.
		/// </summary>
		public void SetFormat(string format) {
			format = format.ToLower();
			if (format.Equals(JsonMode) || format.Equals(XmlMode)) {
				outputFormat = format.ToLower();
			}
		}
		/// <summary>
		/// A DateException is rethrown as it is, and any other exception is wrapped. Error is not
		/// cleared, so repeated calls throw again.
		/// </summary>
		private void ThrowIfError() {
			if (Error != null) {
				if (Error is DateException) {
					throw (DateException)Error;
				}
				throw new DateException("JSON parsing error.", StringHelper.Tm(Error));
			}
		}
		/// <summary>
		/// Batched means a Handler exists and batchSize is positive. In that case shared values are
		/// added to the pending rows themselves and the whole list goes to Handler.d once.
		/// Otherwise each pending row is copied into a fresh context row and passed to Handler.e,
		/// or to Context.Fl without a Handler. Example: ElementValues {total: [5]} with two pending
		/// rows gives both rows total=5.
		/// </summary>
		private void EmitRows() {
			bool batched = Handler != null && batchSize > 0;
			if (sortColumns && IsRootMode()) {
				if (PendingNodes.i() > 0) {
					StringHelper.h((CaseInsensitiveMap)(object)PendingNodes.i(0).FT());
				}
				ElementValues = NodeFactory.D(ElementValues);
				PendingValueBuffers = NodeFactory.h(PendingValueBuffers);
			}
			for (int i = 0; i < PendingNodes.i(); i++) {
				ColumnInfo row = Context.Fc();
				if (!batched) {
					if (IsRootMode()) {
						row.Fd(true);
					}
					// The "*" entry is removed from the fresh row before the pending row is copied
					// in.
					row.Remove("*");
					row.CopyFrom(PendingNodes.i(i));
				}
				KeyEnumerator keys = ElementValues.i();
				while (keys.Fu()) {
					string key = (string)keys.Fm();
					foreach (string value in ElementValues.t(key)) {
						if (batched) {
							PendingNodes.i(i).AddValue(key, value);
						} else {
							row.AddValue(key, value);
						}
					}
				}
				keys = PendingValueBuffers.i();
				while (keys.Fu()) {
					string key = (string)keys.Fm();
					if (batched) {
						PendingNodes.i(i).AddValue(key, PendingValueBuffers.t(key).ToString());
					} else {
						row.AddValue(key, PendingValueBuffers.t(key).ToString());
					}
				}
				if (Handler == null) {
					Context.Fl();
				} else if (!batched) {
					Handler.e(Context);
				}
			}
			if (batched) {
				Handler.d(PendingNodes);
			}
			// The queue is cleared only when batching is configured, whether or not a Handler
			// exists.
			if (batchSize > 0) {
				PendingNodes.Clear();
			}
		}
		/// <summary>
		/// Derives a column name from the concrete path below the root, turning '/' and '[' into
		/// separator and dropping ']'. Example: root /json/data and current /json/data[1]/user/name
		/// cut to "data[1]/user/name", then past the first '/' to "user/name", giving "user_name".
		/// </summary>
		private string BuildColumnName() {
			string path = "/";
			if (HasArrayRoot) {
				if (ObjectRootPath.Length <= ElementPathBuffer.D()) {
					path = StringOps.CharAt(ElementPathBuffer, ArrayRootPath.Length + 1);
				}
			} else if (IsInsideArray) {
				string current = CurrentPathBuffer.ToString();
				int rootSlash = ArrayRootPath.LastIndexOf('/');
				int lastSlash = current.LastIndexOf('/');
				// The path must have a key below the root and must not end in '/'; otherwise the
				// name stays "/", which becomes a lone separator.
				if (lastSlash > rootSlash && lastSlash != current.Length - 1) {
					path = StringOps.Substring(current, rootSlash + 1);
					path = StringOps.Substring(path, path.IndexOf('/') + 1);
					// Drops leading item indexes, so "[2]/x" becomes "x".
					if (stripLeadingIndexes) {
						while (path.IndexOf('[') == 0) {
							path = StringOps.Substring(path, path.IndexOf(']') + 1);
							if (path.IndexOf('/') == 0) {
								path = StringOps.Substring(path, 1);
							}
						}
					}
				}
			}
			// The output never has more characters than the path, so a same-length array is
			// enough.
			char[] chars = new char[path.Length];
			int count = 0;
			for (int i = 0; i < path.Length; i++) {
				char ch = path[i];
				if (ch == '/' || ch == '[') {
					chars[count] = separator;
					count++;
				} else if (ch != ']') {
					chars[count] = ch;
					count++;
				}
			}
			return new string(chars, 0, count);
		}
		/// <summary>
		/// Strips one pair of surrounding double quotes; a lone '"' is returned unchanged.
		/// </summary>
		public string Unquote(string value) {
			if (value.Length >= 2 && value[0] == '"' && value[value.Length - 1] == '"') {
				return StringOps.Substring(value, 1, value.Length - 1);
			}
			return value;
		}
		/// <summary>
		/// Appends one scalar to ValueBuffer, joining repeats with delimiter. The literal token
		/// null leaves nothing but still marks LastValueNull. While aggregating as JSON, the raw
		/// token is kept, quotes included, so the buffer receives valid JSON text. Example: "a"
		/// then null gives "a,"; a null first leaves the buffer empty.
		/// </summary>
		public void AppendValue(string token) {
			if (Error != null) {
				return;
			}
			try {
				string value = "";
				if (!isAggregating || outputFormat.Equals(XmlMode)) {
					if (!token.Equals("null")) {
						value = Unquote(StringHelper.Th(token));
						LastValueNull = false;
					} else {
						value = null;
						LastValueNull = true;
					}
				} else if (outputFormat.Equals(JsonMode)) {
					value = token;
				}
				if (ValueBuffer.D() > 0) {
					ValueBuffer.Append(delimiter);
				}
				if (value != null) {
					ValueBuffer.Append(value);
				}
			} catch (System.Exception ex) {
				Error = ex;
			}
		}
		/// <summary>
		/// Extends the path buffers for a key or container start, enters roots when a path matches,
		/// and starts aggregation when needed. Exceptions are parked in Error.
		/// </summary>
		public void HandleStartToken(string token) {
			if (Error != null) {
				return;
			}
			try {
				string wildcard = "";
				int depth = Tracker.G().y() - 1;
				// This is an array item: the entry one level up in Tracker.G() is "[".
				if (IsArrayItem(depth)) {
					int index = Tracker.N().V(depth - 1);
					if (ArrayIndexing) {
						// An array directly inside an array pushes all three buffers, adding [n]
						// to the concrete path and [i] to the others.
						if (token.Equals("[")) {
							PathLengthStack.Add(CurrentPathBuffer.D());
							ElementLengthStack.Add(ElementPathBuffer.D());
							ArrayLengthStack.Add(ArrayPathBuffer.D());
							if (IsNestedArrayItem(depth)) {
								CurrentPathBuffer.Append("/");
								ElementPathBuffer.Append("/");
								ArrayPathBuffer.Append("/");
							}
							CurrentPathBuffer.Append("[").Append((object)index).Append("]");
							ElementPathBuffer.Append("[i]");
							ArrayPathBuffer.Append("[i]");
						} else if (IsNestedArrayItem(depth)) {
							PathLengthStack.Add(CurrentPathBuffer.D());
							CurrentPathBuffer.Append("/").Append("[").Append((object)index).Append("]");
							ElementLengthStack.Add(ElementPathBuffer.D());
							ElementPathBuffer.Append("/[i]");
							ArrayLengthStack.Add(ArrayPathBuffer.D());
							ArrayPathBuffer.Append("/[i]");
						} else if (index >= minIndex && !CurrentPathBuffer.ToString().Equals(ArrayRootPath)) {
							PathLengthStack.Add(CurrentPathBuffer.D());
							if (!CurrentPathBuffer.ToString().Equals(ObjectRootPath)) {
								CurrentPathBuffer.Append("[").Append((object)index).Append("]");
							}
							ElementLengthStack.Add(ElementPathBuffer.D());
							ArrayLengthStack.Add(ArrayPathBuffer.D());
						}
					}
					if (IsInsideArray && token.Equals("[")) {
						relativeDepth++;
					}
					// Arms the item limit for an array below the root; limitDepth moves down one
					// level when the new array item is itself an array and the outer counter is
					// still under maxItems.
					if (maxItems >= 0 && !ArrayRootPath.Equals(ElementPathBuffer.ToString())) {
						limitDepth = depth - 1;
						if (Tracker.N().V(limitDepth) < maxItems && token.Equals("[")) {
							limitDepth = depth;
						}
					}
				} else {
					if (!token.Equals("{") && !token.Equals("[")) {
						wildcard = CurrentPathBuffer.ToString() + "/*";
						PathLengthStack.Add(CurrentPathBuffer.D());
						CurrentPathBuffer.Append("/").Append(token);
						ElementLengthStack.Add(ElementPathBuffer.D());
						ElementPathBuffer.Append("/").Append(token);
						ArrayLengthStack.Add(ArrayPathBuffer.D());
						ArrayPathBuffer.Append("/").Append(token);
					} else {
						if (token.Equals("[")) {
							if (maxItems >= 0) {
								if (!(limitDepth >= 0 && Tracker.N().V(limitDepth) >= maxItems || ArrayRootPath.Equals(ElementPathBuffer.ToString()))) {
									limitDepth = depth;
								}
							}
							// Records each array's derived column name and whether it lies inside
							// a root, skipping the lone-separator name of the root itself.
							if (trackArrayColumns) {
								string column = BuildColumnName();
								if (!arrayColumns.ContainsKey(column) && !(column.Length == 1 && column[0] == separator)) {
									arrayColumns.o(column, IsInsideArray);
								}
							}
						}
						if (IsInsideArray && ElementPathBuffer.D() >= ArrayRootPath.Length) {
							relativeDepth++;
						}
					}
				}
				// Roots are entered only from outside one. A wildcard match wins over an included
				// path.
				if (!IsInsideArray) {
					if (WildcardMap.ContainsKey(wildcard)) {
						WildcardPath = wildcard;
						// The array path restarts at the wildcard text, and its length stack is
						// rebased on PathLengthStack so later pops trim it in step with the
						// concrete path.
						ArrayPathBuffer.X(0);
						ArrayLengthStack.Clear();
						ArrayLengthStack.D((ICollection)PathLengthStack);
						ArrayLengthStack.Add(CurrentPathBuffer.D());
						ArrayPathBuffer.Append(wildcard);
						ArrayRootPath = ElementPathBuffer.ToString();
						IsInsideArray = true;
						rootToken = token;
						relativeDepth = 0;
					} else if (IncludedPaths.ContainsKey(CurrentPathBuffer.ToString()) || IncludedPaths.ContainsKey(ElementPathBuffer.ToString())) {
						IsInsideArray = true;
						rootToken = token;
						relativeDepth = 0;
						ArrayRootPath = ElementPathBuffer.ToString();
						// The concrete path is replaced by the element path, so indexes above the
						// root do not appear in column names. PathLengthStack is rebased to match.
						CurrentPathBuffer.X(0);
						CurrentPathBuffer.Append(ElementPathBuffer);
						PathLengthStack.Clear();
						PathLengthStack.D((ICollection)ElementLengthStack);
					}
				}
				if (StructuredPaths.Contains(ElementPathBuffer.ToString())) {
					HasArrayRoot = true;
					ObjectRootPath = ElementPathBuffer.ToString();
				}
				// Automatic aggregation registers the container at aggregateDepth + 1 below the
				// root under its derived column name, once per path.
				if (aggregateDepth >= 0 && relativeDepth == aggregateDepth + 1 && !isAggregating) {
					if (!aggregatePaths.ContainsKey(ElementPathBuffer.ToString())) {
						aggregatePaths.y(ElementPathBuffer.ToString(), BuildColumnName());
					}
				}
				if (!isAggregating && IsInsideArray && aggregatePaths.b() > 0) {
					if (aggregatePaths.ContainsKey(ElementPathBuffer.ToString()) || aggregatePaths.ContainsKey(ArrayPathBuffer.ToString())) {
						isAggregating = true;
						aggregateStartDepth = depth;
						// For automatically registered paths the start moves up one level, so
						// aggregate value paths include the container's key.
						if (relativeDepth == aggregateDepth + 1) {
							aggregateStartDepth--;
						}
						if (outputFormat.Equals(XmlMode)) {
							xmlBuffer = new XmlBuffer();
							xmlBuffer.A(false);
							xmlBuffer.X(true);
						} else if (outputFormat.Equals(JsonMode)) {
							jsonBuffer = new JsonBuffer();
							jsonBuffer.f(true);
							jsonBuffer.J(jsonBufferOption);
						}
					}
				}
				// A scalar buffered before a container opens is flushed first. A trailing index
				// segment is cut off the name, so "items_2" becomes "items".
				if (ValueBuffer.D() > 0 && (token.Equals("{") || token.Equals("["))) {
					string column = BuildColumnName();
					if (ArrayIndexing && CurrentPathBuffer.R(CurrentPathBuffer.D() - 1) == ']') {
						column = StringOps.Substring(column, 0, column.LastIndexOf(separator));
					}
					SetColumn(column, ValueBuffer.ToString());
				}
				LastValueNull = true;
			} catch (System.Exception ex) {
				Error = ex;
			}
		}
		/// <summary>
		/// Closing tokens ("]", "}", "json") finish containers, items and rows. Any other token
		/// ends a key's value and assigns ValueBuffer to a column. Exceptions are parked in Error.
		/// </summary>
		public void HandleEndToken(string token) {
			if (Error != null) {
				return;
			}
			int depth = Tracker.G().y() - 1;
			bool limited = false;
			// While the limited array's counter has reached maxItems, buffered values are
			// discarded. The limit is lifted when that array itself closes.
			if (limitDepth >= 0) {
				if (Tracker.N().V(limitDepth) >= maxItems) {
					limited = true;
					ValueBuffer.X(0);
					LastValueNull = true;
				}
				if (token.Equals("]") && depth == limitDepth) {
					limitDepth = -1;
				}
			}
			if (token.Equals("]") || token.Equals("}") || token.Equals("json")) {
				if (IsArrayItem(depth)) {
					try {
						// With emitEmptyArrayItems, an object closing right after an array end
						// writes a null column plus an order marker. A DateException here is
						// ignored.
						if (emitEmptyArrayItems && !limited && token.Equals("}") && previousContainer.Equals("[")) {
							string column = BuildColumnName();
							SetColumn(column, null);
							if (recordElementOrder) {
								SetColumn("json:repeatElementOrder", column);
							}
						}
					} catch (DateException) {
					}
					// Items of nested arrays only flush any aggregate and pop their one path
					// level.
					if (ArrayIndexing && IsNestedArrayItem(depth)) {
						if (isAggregating) {
							try {
								WriteAggregateValue(null, false);
							} catch (System.Exception ex) {
								Error = ex;
							}
						}
						PopPath();
					} else {
						if (token.Equals("]")) {
							// In delimited mode, an array end after a token that passes
							// StringHelper.Df writes the joined list to the derived column.
							if (pushMode == ModeDelimited && StringHelper.Df(previousToken)) {
								try {
									SetColumn(BuildColumnName(), ValueBuffer.ToString());
								} catch (System.Exception ex) {
									Error = ex;
								}
							}
							if (isAggregating && ArrayIndexing) {
								try {
									WriteAggregateValue(null, false);
								} catch (System.Exception ex) {
									Error = ex;
								}
							}
						}
						if (!isAggregating) {
							try {
								if (CompleteRow(token)) {
									LastValueNull = true;
								}
							} catch (System.Exception ex) {
								Error = ex;
							}
						}
						// Pops only when HandleStartToken pushed for this item ("]" items, or
						// non-root items with index of at least minIndex). These must mirror each
						// other or the stacks drift.
						if (ArrayIndexing && (token.Equals("]") || Tracker.N().V(depth - 1) >= minIndex && !CurrentPathBuffer.ToString().Equals(ArrayRootPath))) {
							PopPath();
						}
					}
				} else if (depth == 0) {
					try {
						if (CompleteRow(token)) {
							LastValueNull = true;
						}
						if (batchSize > 0) {
							EmitRows();
						}
						PopPath();
					} catch (System.Exception ex) {
						Error = ex;
					}
				}
				// A delimited array under a KeyedPathMap path, ended after an empty previous
				// token, is appended to the pending buffer for the current mode, as at the value
				// branch below.
				if (pushMode == ModeDelimited && token.Equals("]") && previousToken.Length == 0 && KeyedPathMap.ContainsKey(ElementPathBuffer.ToString())) {
					string column = (string)KeyedPathMap.t(ElementPathBuffer.ToString());
					if (HasArrayRoot) {
						if (PendingArrayBuffers.ContainsKey(column)) {
							PendingArrayBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
						} else {
							PendingArrayBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
						}
					} else if (IsInsideArray) {
						if (PendingElementBuffers.ContainsKey(column)) {
							PendingElementBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
						} else {
							PendingElementBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
						}
					} else {
						if (PendingValueBuffers.ContainsKey(column)) {
							PendingValueBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
						} else {
							PendingValueBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
						}
					}
				}
				// Inside a root the depth drops unless the element path is above the root or an
				// array item object is closing; outside a root it resets to -1.
				if (IsInsideArray) {
					if (!(ElementPathBuffer.D() < ArrayRootPath.Length || token.Equals("}") && IsArrayItem(depth))) {
						relativeDepth--;
					}
				} else {
					relativeDepth = -1;
				}
				// Remembers the closing context; the value branch compares a key with
				// previousContainer to notice that its value was a container that has just closed.
				previousContainer = depth > 0 ? Tracker.G().V(depth - 1) : "";
				previousToken = token;
				if (token.Equals("]")) {
					lastArrayIndex = Tracker.N().V(depth);
				} else {
					lastArrayIndex = -1;
				}
			} else {
				// For a token that passes StringHelper.Df, the container is taken from Tracker.G()
				// at this depth, and inArray means the value is an array element.
				string container = StringHelper.Df(token) ? Tracker.G().V(depth) : token;
				bool inArray = StringHelper.Df(token) && container.Equals("[");
				string currentPath = CurrentPathBuffer.ToString();
				string elementPath = ElementPathBuffer.ToString();
				// Limited values are dropped, but the path is still popped so the buffers stay
				// balanced.
				if (limited) {
					if (!inArray) {
						PopPath();
						previousContainer = container;
					} else {
						previousContainer = depth > 0 ? Tracker.G().V(depth - 1) : "";
					}
					previousToken = token;
				} else {
					try {
						string column = null;
						// Column lookup order: exact concrete path in ElementPaths, RenamedKeys,
						// KeyedPathMap, indexed ElementPaths keys for array elements, structured
						// ElementPaths, and finally a derived name inside a root when
						// KeepEmptyArrays is set.
						if (ElementPaths.ContainsKey(currentPath)) {
							column = AddElementValue(currentPath, token, inArray);
						} else if (RenamedKeys.ContainsKey(elementPath)) {
							if (!previousContainer.Equals(token)) {
								column = (string)RenamedKeys.t(elementPath);
								// Outside a root the value is stored in ElementValues for all rows
								// and column is nulled, so nothing is written below.
								if (!IsInsideArray) {
									if (!ElementValues.ContainsKey(column)) {
										ElementValues.o(column, new ItemList<string>());
									} else if (inArray && pushMode == ModeDelimited) {
										ElementValues.t(column).Clear();
									}
									ElementValues.t(column).Add(ValueBuffer.ToString());
									column = null;
								}
							}
						} else if (KeyedPathMap.ContainsKey(elementPath)) {
							if (!previousContainer.Equals(token)) {
								column = (string)KeyedPathMap.t(elementPath);
								if (HasArrayRoot) {
									if (!(inArray && pushMode == ModeDelimited)) {
										if (PendingArrayBuffers.ContainsKey(column)) {
											PendingArrayBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
										} else {
											PendingArrayBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
										}
									}
								} else if (IsInsideArray) {
									if (!(inArray && pushMode == ModeDelimited)) {
										if (PendingElementBuffers.ContainsKey(column)) {
											PendingElementBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
										} else {
											PendingElementBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
										}
									}
								} else {
									if (!(inArray && pushMode == ModeDelimited)) {
										if (PendingValueBuffers.ContainsKey(column)) {
											PendingValueBuffers.t(column).Append(delimiter).Append(ValueBuffer.ToString());
										} else {
											PendingValueBuffers.o(column, new StringAppender(ValueBuffer.ToString()));
										}
									}
								}
								column = null;
							}
						} else if (inArray && ElementPaths.ContainsKey(currentPath + "[" + Tracker.N().V(depth) + "]")) {
							column = AddElementValue(currentPath + "[" + Tracker.N().V(depth) + "]", token, inArray);
						} else if (inArray && ElementPaths.ContainsKey(elementPath + "[" + Tracker.N().V(depth) + "]")) {
							column = AddElementValue(elementPath + "[" + Tracker.N().V(depth) + "]", token, inArray);
						} else if (HasArrayRoot && ElementPaths.ContainsKey(elementPath)) {
							column = (string)ElementPaths.t(elementPath);
						} else if (KeepEmptyArrays && IsInsideArray && !isAggregating) {
							column = BuildColumnName();
							if (!container.Equals("[")) {
								int parentIndex = Tracker.N().V(depth - 1);
								if (parentIndex > 0) {
									IndexBuffer.X(0);
									IndexBuffer.Append(separator).Append((object)parentIndex);
									column = StringOps.Substring(column, 0, column.Length - IndexBuffer.D());
								}
							}
						}
						if (isAggregating) {
							WriteAggregateValue(token, inArray);
						} else if (!StringHelper.Df(column)) {
							if (pushMode == ModeDelimited) {
								if (!StringHelper.Df(token)) {
									if (!(previousContainer.Equals(token) && LastValueNull)) {
										SetColumn(column, LastValueNull ? null : ValueBuffer.ToString());
										if (recordElementOrder) {
											SetColumn("json:repeatElementOrder", column);
										}
									}
								}
							} else {
								// Indexed mode appends separator and position: "tags" at index 3
								// becomes "tags_3".
								if (inArray && pushMode == ModeIndexed) {
									column = column + separator + Tracker.N().V(depth);
								}
								if (!(previousContainer.Equals(token) && !container.Equals(previousToken) && !inArray)) {
									SetColumn(column, LastValueNull ? null : ValueBuffer.ToString());
									if (recordElementOrder) {
										SetColumn("json:repeatElementOrder", column);
									}
								}
							}
						}
						// A value whose token equals its container completes the row.
						if (container.Equals(token)) {
							CompleteRow(token);
						}
					} catch (System.Exception ex) {
						Error = ex;
					}
					// In delimited and indexed modes an empty token keeps ValueBuffer, so array
					// elements keep accumulating.
					if (!(token.Equals("") && !isAggregating && pushMode != ModeEachEntry)) {
						ValueBuffer.X(0);
						LastValueNull = true;
					}
					// Only values of keys pushed a path level; array elements did not, so they
					// only update previousContainer.
					if (!inArray) {
						PopPath();
						previousContainer = container;
					} else {
						previousContainer = depth > 0 ? Tracker.G().V(depth - 1) : "";
					}
					previousToken = token;
				}
			}
		}
		/// <summary>
		/// Looks up the column for path. Outside a root the value goes to ElementValues and null is
		/// returned; it returns "" when previousContainer equals the token.
		/// </summary>
		private string AddElementValue(string path, string token, bool inArray) {
			string column = "";
			if (!previousContainer.Equals(token)) {
				column = (string)ElementPaths.t(path);
				if (!IsInsideArray) {
					if (!ElementValues.ContainsKey(column)) {
						ElementValues.o(column, new ItemList<string>());
					} else if (inArray && pushMode == ModeDelimited) {
						ElementValues.t(column).Clear();
					}
					ElementValues.t(column).Add(ValueBuffer.ToString());
					column = null;
				}
			}
			return column;
		}
		/// <summary>
		/// An array item: the Tracker.G() entry one level up is "[".
		/// </summary>
		private bool IsArrayItem(int depth) {
			return depth >= 1 && Tracker.G().V(depth - 1).Equals("[");
		}
		/// <summary>
		/// An item of an array that is itself an array element.
		/// </summary>
		private bool IsNestedArrayItem(int depth) {
			return depth >= 2 && Tracker.G().V(depth - 2).Equals("[");
		}
		/// <summary>
		/// Writes to BackupNode inside a structured object, otherwise to CurrentNode. ElementPrefix
		/// is added unless the name already has ':', so "json:repeatElementOrder" keeps its name.
		/// The buffer is cleared afterwards, so callers must read it first.
		/// </summary>
		private void SetColumn(string name, string value) {
			ColumnInfo target = CurrentNode;
			if (HasArrayRoot) {
				target = BackupNode;
			}
			if (IsRootMode()) {
				name = StringHelper.Dr(name);
			}
			if (!StringHelper.Df(ElementPrefix) && !name.Contains(":")) {
				if (padMissingValues) {
					PadColumn(target, ElementPrefix + ":" + name);
				}
				target.AddValue(ElementPrefix + ":" + name, value);
			} else {
				if (padMissingValues) {
					PadColumn(target, name);
				}
				target.AddValue(name, value);
			}
			ValueBuffer.X(0);
			LastValueNull = true;
		}
		/// <summary>
		/// Inside an array item object, fills the column with empty (root mode: null) entries up to
		/// the item's index. Example: index 3 with one existing value adds two entries first.
		/// </summary>
		private void PadColumn(ColumnInfo node, string column) {
			if (HasArrayRoot) {
				// The column naming the root itself is not padded.
				if (CurrentPathBuffer.ToString().Equals(ObjectRootPath + "/" + StringOps.Substring(column, column.IndexOf(separator) + 1))) {
					return;
				}
			} else {
				if (CurrentPathBuffer.ToString().Equals(ArrayRootPath + "/" + column)) {
					return;
				}
			}
			int depth = Tracker.G().y() - 2;
			if (Tracker.G().V(depth).Equals("{") && IsArrayItem(depth)) {
				int index = Tracker.N().V(depth - 1);
				int count;
				if (IsRootMode()) {
					count = node.GetInt(node.Fw(column));
				} else {
					count = node.GetInt(column);
				}
				for (int i = count; i < index; i++) {
					if (IsRootMode()) {
						node.AddValue(column, (string)null);
					} else {
						node.AddValue(column, "");
					}
				}
			}
		}
		/// <summary>
		/// Finishes a row when the element path is back at the array root or the structured-object
		/// root, returning true; otherwise returns false.
		/// </summary>
		private bool CompleteRow(string token) {
			string elementPath = ElementPathBuffer.ToString();
			if (elementPath.Equals(ArrayRootPath)) {
				if (IsRootMode()) {
					PendingElementBuffers = NodeFactory.h(PendingElementBuffers);
				}
				KeyEnumerator keys = PendingElementBuffers.i();
				while (keys.Fu()) {
					string key = (string)keys.Fm();
					SetColumn(key, PendingElementBuffers.t(key).ToString());
				}
				PendingElementBuffers.Clear();
				// The root is left only when the closing token ends the concrete path.
				if (CurrentPathBuffer.ToString().EndsWith(token) && !StringHelper.Df(token)) {
					IsInsideArray = false;
				}
				// Each saved structured object becomes its own row, merged with CurrentNode's
				// columns.
				if (SavedNodes.i() > 0) {
					Cursor<ColumnInfo> saved = SavedNodes.k();
					try {
						while (saved.MoveNext()) {
							ColumnInfo node = saved.Current;
							ColumnInfo row = NodeFactory.h(Context, CurrentNode, IsRootMode());
							StringHelper.Dj(CurrentNode, row, false);
							StringHelper.Dj(node, row, false);
							PendingNodes.Add(row);
						}
					} finally {
						if (saved != null) {
							((IDisposable)saved).Dispose();
						}
					}
					SavedNodes = new ColumnList<ColumnInfo>();
				} else if ((IsInsideArray || NodeFactory.h(CurrentNode, IsRootMode()))
					&& (StringHelper.Df(WildcardPath) || !(ArrayRootPath + "/*").Equals(WildcardPath))) {
					PendingNodes.Add(CurrentNode);
				}
				// With batching, emits exactly when the queue reaches batchSize.
				if (batchSize > 0 && PendingNodes.i() == batchSize) {
					EmitRows();
				}
				// The next working row is derived from the first queued row if any, else from the
				// current one.
				if (PendingNodes.i() > 0) {
					CurrentNode = NodeFactory.h(Context, PendingNodes.i(0), IsRootMode());
				} else {
					CurrentNode = NodeFactory.h(Context, CurrentNode, IsRootMode());
				}
				return true;
			}
			if (elementPath.Equals(ObjectRootPath)) {
				if (IsRootMode()) {
					PendingArrayBuffers = NodeFactory.h(PendingArrayBuffers);
				}
				KeyEnumerator keys = PendingArrayBuffers.i();
				while (keys.Fu()) {
					string key = (string)keys.Fm();
					SetColumn(key, PendingArrayBuffers.t(key).ToString());
				}
				PendingArrayBuffers.Clear();
				// The structured object is left only when the element path ends with the token.
				if (elementPath.EndsWith(token)) {
					HasArrayRoot = false;
					ObjectRootPath = "";
				}
				if (HasArrayRoot || NodeFactory.h(BackupNode, IsRootMode())) {
					SavedNodes.Add(BackupNode);
					BackupNode = NodeFactory.h(Context, BackupNode, IsRootMode());
				}
				return true;
			}
			return false;
		}
		/// <summary>
		/// While aggregating, records a value under a path built from aggregateStartDepth to the
		/// current depth. "{" levels are skipped, "[" levels become /Row (not the last level unless
		/// it sits under an array), keys become /key or /~empty~, and positive indexes add [n].
		/// Example: key items, array level with index 2, key name gives /items/Row[2]/name. A null
		/// token only checks for the end.
		/// </summary>
		private void WriteAggregateValue(string token, bool inArray) {
			int depth = Tracker.G().y() - 1;
			if (!(token == null || previousContainer.Equals(token) && lastArrayIndex >= 0)) {
				DeferredPathBuffer.X(0);
				for (int i = aggregateStartDepth; i <= depth; i++) {
					if (Tracker.G().V(i).Equals("{")) {
						continue;
					}
					if (Tracker.G().V(i).Equals("[")) {
						if (!(i == depth && !Tracker.G().V(i - 1).Equals("["))) {
							DeferredPathBuffer.Append("/Row");
						}
					} else {
						DeferredPathBuffer.Append("/");
						if (StringHelper.Df(Tracker.G().V(i))) {
							DeferredPathBuffer.Append("~empty~");
						} else {
							DeferredPathBuffer.Append(Tracker.G().V(i));
						}
					}
					if (Tracker.N().V(i) > 0) {
						DeferredPathBuffer.Append("[").Append((object)Tracker.N().V(i)).Append("]");
					}
				}
				if (outputFormat.Equals(XmlMode)) {
					xmlBuffer.Fx(DeferredPathBuffer.ToString(), ValueBuffer.ToString());
				} else if (outputFormat.Equals(JsonMode)) {
					// JSON array elements get [0] unless already indexed, so the buffer keeps them
					// as an array.
					if (inArray) {
						if (!DeferredPathBuffer.ToString().EndsWith("]")) {
							DeferredPathBuffer.Append("[0]");
						}
						jsonBuffer.k(DeferredPathBuffer.ToString(), ValueBuffer.ToString());
					} else if (previousToken.Equals("]") && previousContainer.Equals(token)) {
						jsonBuffer.k(DeferredPathBuffer.ToString() + "[0]", LastValueNull ? null : ValueBuffer.ToString());
					} else if (previousToken.Equals("}") && previousContainer.Equals(token)) {
						jsonBuffer.k(DeferredPathBuffer.ToString(), LastValueNull ? null : ValueBuffer.ToString());
					} else {
						jsonBuffer.k(DeferredPathBuffer.ToString(), ValueBuffer.ToString());
					}
				}
			}
			string elementPath = ElementPathBuffer.ToString();
			string arrayPath = ArrayPathBuffer.ToString();
			// Back at a registered path outside an array element, the serialized buffer is written
			// to its column and aggregation stops.
			if (IsInsideArray && !inArray && (aggregatePaths.ContainsKey(elementPath) || aggregatePaths.ContainsKey(arrayPath))) {
				if (outputFormat.Equals(XmlMode)) {
					if (aggregatePaths.ContainsKey(elementPath)) {
						SetColumn((string)aggregatePaths.t(elementPath), xmlBuffer.ToString());
					} else {
						SetColumn((string)aggregatePaths.t(arrayPath), xmlBuffer.ToString());
					}
				} else if (outputFormat.Equals(JsonMode)) {
					if (aggregatePaths.ContainsKey(elementPath)) {
						SetColumn((string)aggregatePaths.t(elementPath), jsonBuffer.ToString());
					} else {
						SetColumn((string)aggregatePaths.t(arrayPath), jsonBuffer.ToString());
					}
				}
				isAggregating = false;
			}
		}
		/// <summary>
		/// Truncates each buffer to the length saved by its latest push and drops that entry.
		/// </summary>
		private void PopPath() {
			int last = PathLengthStack.y() - 1;
			CurrentPathBuffer.X(PathLengthStack.V(last));
			PathLengthStack.f(last);
			last = ElementLengthStack.y() - 1;
			ElementPathBuffer.X(ElementLengthStack.V(last));
			ElementLengthStack.f(last);
			last = ArrayLengthStack.y() - 1;
			ArrayPathBuffer.X(ArrayLengthStack.V(last));
			ArrayLengthStack.f(last);
		}
		public void OnItemIndex(int index, string token) {
		}
		public void OnDelimiter(string token) {
		}
		/// <summary>
		/// Format names compared after lower-casing in SetFormat.
		/// </summary>
		public static string XmlMode = "xml";
		public static string JsonMode = "json";
		public static string PushEachEntry = "pusheachentry";
		public static string PushAsDelimited = "pushasdelimited";
		public static string PushWithIndex = "pushwithindex";
		/// <summary>
		/// Values stored in pushMode.
		/// </summary>
		private static int ModeEachEntry = 0;
		private static int ModeDelimited = 1;
		private static int ModeIndexed = 2;
	}
}

/*
 * Turns XML into output rows by handling element, text and attribute events from a MetadataReader.
 * InitializePaths must run first: it creates the parser and splits the requested paths into exact
 * root paths and wildcard patterns. During ParseMarkup, the start and end handlers keep
 * pathBuilder holding the current path of local names. They open a row in outputBuffer when that
 * path matches, and store text and attributes as columns, renamed through pathMap. FlushItems
 * hands finished rows to the context or itemHandler. Handler exceptions are held in Error, which
 * silences later events until ParseMarkup or EndDocument rethrows it.
 */
using System;
namespace ODataProvider {
	internal class XmlStreamConverter : JsonPathBuilder, IXmlEventHandler {
		protected internal CommandArguments context;
		protected internal MetadataReader parser;
		protected internal IJsonEventSink itemHandler;
		protected internal string contentType = null;
		protected internal NameValueStore pathMap = null;
		protected internal bool emitValues = true;
		protected internal ObjectList2 rootPaths = new ObjectList2();
		protected internal ObjectList2 wildcardPaths = new ObjectList2();
		protected internal bool repeatAttributes = true;
		private bool preserveWhitespace = true;
		private bool addRepeatPaths = false;
		protected internal string pageTitleFormat = "{0}";
		protected internal string previousPath = null;
		protected internal JsonPathBuilder.PathStack pathStack = new JsonPathBuilder.PathStack();
		protected internal ColumnFlattener outputBuffer = new ColumnFlattener();
		protected internal CamlStringBuilder valueBuilder = new CamlStringBuilder();
		/// <summary>
		/// Holds text gathered for a parent before its first child starts. It is set aside while
		/// the child is handled and restored into valueBuilder when that child ends.
		/// </summary>
		protected internal string pendingValue = null;
		protected internal bool isEmptyValue = false;
		protected internal CamlStringBuilder pathBuilder = new CamlStringBuilder(1024);
		/// <summary>
		/// pathOffsets[d] is pathBuilder's length before segment d was appended. pathDepth is the
		/// top index and is -1 when the path is empty.
		/// </summary>
		private int[] pathOffsets = new int[64];
		private int pathDepth = -1;
		protected internal bool hasPathMap = false;
		protected internal bool hasWildcards = false;
		protected internal bool hasAttributePaths = false;
		protected internal NameValueStore attributePaths = null;
		/// <summary>
		/// Caches the wildcard pattern matched by each concrete path; misses are not cached.
		/// </summary>
		protected internal NameValueStore resolvedPaths = new NameValueStore();
		/// <summary>
		/// Holds paths of elements seen to contain child elements; their end tags write no value of
		/// their own.
		/// </summary>
		protected internal NameValueStore repeatPaths = new NameValueStore();
		protected internal bool hasRootPath = false;
		protected internal string lastValue = null;
		protected internal bool pageProviderCreated = false;
		protected internal string currentPath = null;
		protected internal string lastElementName = null;
		protected internal string localName = null;
		/// <summary>
		/// A null context is rejected at once because FlushItems and EnsurePageProvider read it.
		/// </summary>
		public XmlStreamConverter(CommandArguments context) {
			if (context == null) {
				throw new CompileException("XmlStream", "The context must be specified for XmlStream to create items.");
			}
			this.context = context;
			this.outputBuffer.SetPathMode(ColumnFlattener.PathModeWildcard);
		}
		public virtual void InitializePaths(ValueList<string> paths) {
			this.parser = new MetadataReader(this);
			this.parser.SetFlag(false);
			this.parser.SetOptionA(false);
			this.parser.ConvertValue("CacheContent=False");
			this.parser.ConvertValue("Charset=" + this.charset);
			this.parser.ConvertValue("StringProcessingOptions=1");
			this.parser.ConvertValue("DisableEvalEntityEvent=True");
			this.parser.ConvertValue("PreserveWhitespace=" + this.preserveWhitespace);
			// With no paths, the whole document is one row scope at "/". Otherwise each path is
			// normalized with "[0]" removed, and any path containing WildcardMarker becomes a
			// pattern. Both lists are appended to, not cleared.
			if (paths.G() == 0) {
				this.rootPaths.Add("/");
				this.hasRootPath = true;
			} else {
				string path, normalized;
				using (var enumerator = paths.b()) {
					while (enumerator.MoveNext()) {
						path = enumerator.get_Current();
						normalized = JsonPathBuilder.NormalizePath(path, true);
						if (normalized.IndexOf(JsonPathBuilder.WildcardMarker) > 0) {
							this.wildcardPaths.Add(normalized);
						} else {
							this.rootPaths.Add(normalized);
							// After normalization, only "/" has length 1.
							if (normalized.Length == 1) {
								this.hasRootPath = true;
							}
						}
					}
				}
			}
			this.outputBuffer.Reset();
			this.pathBuilder.V(0);
			this.pathOffsets = new int[64];
			this.pathDepth = -1;
			// The path-map flag is recomputed here so that a map set earlier is honoured.
			this.hasPathMap = this.pathMap != null && this.pathMap.e() > 0;
			this.hasWildcards = this.wildcardPaths != null && this.wildcardPaths.h() > 0;
		}
		public void ParseMarkup(string markup) {
			// Raises any error left by the event handlers during an earlier call before parsing
			// more.
			this.ThrowIfError();
			// This is a case-sensitive test: a content type without a lowercase "xml" is refused
			// before parsing.
			if (this.contentType != null && this.contentType.Contains("xml") == false) {
				throw ErrorFactory2.Create("500", "Invalid XML markup. Expected xml, but instead found [{0}].", this.contentType);
			}
			try {
				this.parser.SetValue(markup);
			} catch (System.Exception ex) {
				if (StringHelper.GetMessage(ex).Contains("Invalid XML")) {
					throw ErrorFactory2.Create("500", "{0} Expected xml, but could not parse the response.", StringHelper.GetMessage(ex));
				}
				throw new CompileException("500", StringHelper.GetMessage(ex));
			}
		}
		public virtual void EndDocument() {
			// Emits the row still open at the end, leaving its scope first. The buffer is reset
			// before any stored error is raised, so a failed document leaves no stale row.
			if (this.outputBuffer.HasParent() || this.outputBuffer.HasRows()) {
				this.outputBuffer.ExitPath();
				this.FlushItems();
			}
			this.outputBuffer.Reset();
			this.ThrowIfError();
		}
		public virtual StringDictionary<string, string> FlattenKeys() {
			throw new CompileException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}
		public virtual StringDictionary<string, string> FlattenValues() {
			throw new CompileException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}
		public virtual void SetPathMap(NameValueStore map) {
			ApplyPathMap(map, true);
		}
		protected internal void ApplyPathMap(NameValueStore map, bool removeFirstIndex) {
			// lowerCaseKeys is passed as BuildFlatMap's value flag, so with its default the mapped
			// column names are lowercased, while the paths keep their case apart from
			// normalization.
			this.pathMap = BuildFlatMap(map, this.lowerCaseKeys, removeFirstIndex);
			this.hasPathMap = (map != null && map.e() > 0);
			if (this.hasPathMap) {
				var keys = this.pathMap.i();
				while (keys.Dn()) {
					string key = (string)keys.DS();
					// Collects attribute keys that carry a predicate. For example, the key
					// /a/b@href[@rel=x] records /a/b@href in attributePaths, which
					// AddAttributePaths checks first.
					if (key.Contains("[@")) {
						int slash = key.LastIndexOf('/');
						int predicate = TextHelper.Substring(key, slash).IndexOf("[@");
						if (predicate > 0) {
							this.hasAttributePaths = true;
							if (this.attributePaths == null) {
								this.attributePaths = new NameValueStore();
							}
							this.attributePaths.s(TextHelper.Substring(key, 0, slash + predicate), "");
						}
					}
				}
			}
		}
		public void SetEmitValues(bool value) {
			this.emitValues = value;
		}
		public virtual void SetAggregateFlag(bool value) {
			throw new CompileException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}
		public virtual void AggregateItems(NameValueStore items) {
			throw new CompileException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}
		public void SetContentType(string value) {
			this.contentType = value;
		}
		public virtual void OnCharacters(string text) {
			if (this.Error != null) {
				return;
			}
			try {
				this.valueBuilder.vQ(text);
			} catch (System.Exception ex) {
				this.Error = ex;
			}
		}
		public virtual void OnStartElement(string uri, string name, string qName, bool isEmpty) {
			if (this.Error != null) {
				return;
			}
			// Text gathered so far belongs to the parent. It is parked in pendingValue so the
			// child's text starts empty.
			if (this.valueBuilder.X() > 0) {
				this.pendingValue = this.valueBuilder.ToString();
				this.valueBuilder.V(0);
				this.isEmptyValue = false;
			}
			this.isEmptyValue = isEmpty;
			try {
				// Grows the offsets before PushPath so the next depth index fits.
				if (this.pathDepth == this.pathOffsets.Length - 1) {
					this.GrowPathOffsets();
				}
				int colon = name.IndexOf(':');
				if (colon > 0) {
					this.localName = TextHelper.Substring(name, colon + 1);
				} else {
					this.localName = name;
				}
				this.pathStack.Push(this.localName);
				string path = null;
				// Without parked text, the parent has gained a child element, so its path (still
				// without this child) is marked as a container. Under a wildcard row, the concrete
				// form built from lastElementName is marked too, because the built path holds the
				// marker.
				if (this.pendingValue == null) {
					this.currentPath = this.pathBuilder.ToString();
					if (this.repeatPaths.Contains(this.currentPath) == false) {
						this.repeatPaths.s(this.currentPath, "");
					}
					if (this.hasWildcards && this.outputBuffer.CurrentPath().Equals(this.currentPath) && this.currentPath.EndsWith("/" + JsonPathBuilder.WildcardMarker)) {
						path = TextHelper.Substring(this.currentPath, 0, this.currentPath.Length - 1) + this.lastElementName;
						this.repeatPaths.s(path, "");
					}
				} else {
					// An empty child that follows parent text unmarks the parent, so the parent's
					// text is still written.
					if (this.isEmptyValue && this.repeatPaths.ContainsKey(this.pathBuilder.ToString())) {
						this.repeatPaths.Remove(this.pathBuilder.ToString());
					}
				}
				// In root mode, the first element opens the "/" row scope.
				if (this.hasRootPath == true && this.outputBuffer.HasParent() == false && this.pathBuilder.X() == 0) {
					this.outputBuffer.EnterPath("/");
				}
				this.PushPath("/" + this.localName);
				path = this.pathBuilder.ToString();
				// A newly matched wildcard pattern flushes pending rows and opens a row scope for
				// it. pathBuilder is then rewritten to the pattern and pathOffsets rebuilt from
				// its slashes; /feed/% gives offsets 0 and 5 with pathDepth 1. Later children
				// therefore build on the pattern form.
				if (this.hasWildcards) {
					string wildcardPath = this.ResolveWildcardPath(path);
					if (StringHelper.IsNullOrEmpty(wildcardPath) == false) {
						if (this.outputBuffer.CurrentPath().Equals(wildcardPath) == false) {
							this.FlushItems();
							this.outputBuffer.EnterPath(wildcardPath);
							if (this.addRepeatPaths) {
								CamlStringBuilder repeatPath = new CamlStringBuilder();
								int level;
								for (level = 0; level < this.pathStack.Depth(); level++) {
									repeatPath.vQ("/").vQ(this.pathStack.GetName(level));
								}
								this.outputBuffer.AddColumn(wildcardPath + "[_repeatpath]", "_repeatpath", repeatPath.ToString());
								this.outputBuffer.AddColumn(wildcardPath + "[_wildcardrepeatpath]", "_wildcardrepeatpath", StringHelper.Replace(wildcardPath, "%", "*"));
							}
							this.pathBuilder.V(0);
							this.pathBuilder.vQ(wildcardPath);
							int slash = -1;
							this.pathDepth = -1;
							do {
								slash++;
								slash = wildcardPath.IndexOf('/', slash);
								if (slash >= 0) {
									this.pathDepth++;
									this.pathOffsets[this.pathDepth] = slash;
								}
							} while (slash >= 0);
							// The real element name is kept so the marker can be turned back into
							// a name when values are stored.
							this.lastElementName = this.localName;
						}
					}
				}
				// An exact root path starts a fresh row after flushing the earlier ones.
				if (this.rootPaths.Contains(path)) {
					this.FlushItems();
					if (this.addRepeatPaths && !this.outputBuffer.CurrentPath().Equals(path)) {
						this.outputBuffer.EnterPath(path);
						this.outputBuffer.AddColumn(path + "[_repeatpath]", "_repeatpath", path);
					} else {
						this.outputBuffer.EnterPath(path);
					}
				}
				if (this.repeatAttributes) {
					this.AddAttributePaths();
				}
			} catch (System.Exception ex) {
				this.Error = ex;
			}
		}
		public virtual void OnEndElement(string uri, string name, string qName, bool isEmpty) {
			if (this.Error != null) {
				return;
			}
			if (name.IndexOf(':') > 0) {
				this.localName = TextHelper.Substring(name, name.IndexOf(':') + 1);
			} else {
				this.localName = name;
			}
			string path = this.pathBuilder.ToString();
			bool written = false;
			// This branch runs when leaving the element that opened the current row. Its own text
			// is written unless it is a container, and then the row scope closes.
			if (this.outputBuffer.HasParent() && path.Equals(this.outputBuffer.CurrentPath())) {
				try {
					if (this.repeatPaths.ContainsKey(path) == false) {
						this.WriteValue(this.localName);
					}
					this.outputBuffer.ExitPath();
					written = true;
				} catch (System.Exception ex) {
					System.Exception error = ex;
					this.Error = error;
				}
			}
			// The outermost element is ending: its value is written if a root row is still open;
			// otherwise the pending rows are flushed.
			if (this.pathDepth == 0) {
				try {
					if (this.hasRootPath == true && this.outputBuffer.HasParent()) {
						this.WriteValue(this.localName);
					} else {
						this.FlushItems();
					}
					this.isEmptyValue = false;
					this.valueBuilder.V(0);
					this.pathStack.Pop();
					this.PopPath();
					return;
				} catch (System.Exception ex) {
					System.Exception error = ex;
					this.Error = error;
				}
			} else {
				// Containers return without writing. For wildcard paths, the key checked is the
				// concrete form recorded in OnStartElement.
				if (this.hasWildcards && path.EndsWith("/" + JsonPathBuilder.WildcardMarker)) {
					if (this.repeatPaths.ContainsKey(TextHelper.Substring(path, 0, path.Length - 1) + this.localName)) {
						this.pathStack.Pop();
						this.PopPath();
						return;
					}
				} else {
					if (this.repeatPaths.ContainsKey(path)) {
						this.pathStack.Pop();
						this.PopPath();
						return;
					}
				}
			}
			try {
				if (written == false) {
					this.WriteValue(this.localName);
				}
			} catch (System.Exception ex) {
				System.Exception error = ex;
				this.Error = error;
			}
			this.isEmptyValue = false;
			this.valueBuilder.V(0);
			// Restores the parent's parked text so further parent text appends to it.
			if (this.pendingValue != null) {
				this.valueBuilder.vQ(this.pendingValue);
				this.pendingValue = null;
			}
			this.pathStack.Pop();
			this.PopPath();
		}
		public void OnSpecialSection(string name, string text) {
			if (this.Error != null) {
				return;
			}
			// Appends text as OnCharacters does, but lets exceptions propagate instead of storing
			// them.
			this.valueBuilder.vQ(text);
		}
		public void OnMeta(string text) {
		}
		public void OnError(int type, string name) {
		}
		public void OnEvalEntity(string name, string[] values) {
		}
		public void OnComment(string text) {
		}
		public void OnIgnorableWhitespace(string text) {
		}
		public void OnProcessingInstruction(string text) {
		}
		public void OnStartPrefixMapping(string name, string value) {
		}
		public void OnEndPrefixMapping(string text) {
		}
		protected internal virtual void AddAttributePaths() {
			int count = this.parser.GetCountB();
			for (int index = 0; index < count; index++) {
				string attributePath = this.pathBuilder.ToString() + "@" + this.parser.GetNameB(index);
				if (this.hasAttributePaths && this.attributePaths.ContainsKey(attributePath)) {
					for (int other = 0; other < count; other++) {
						if (index != other) {
							string predicate = "[@" + this.parser.GetNameB(other) + "=" + this.parser.GetDescriptionB(other) + "]";
							string mappedPath = attributePath + predicate;
							if (this.pathMap.ContainsKey(mappedPath)) {
								this.StoreMapped(mappedPath, this.parser.GetNameB(index), this.parser.GetDescriptionB(index), true);
							}
						}
					}
				}
				this.StoreAttribute(attributePath, this.parser.GetNameB(index), this.parser.GetDescriptionB(index));
			}
		}
		protected internal virtual void WriteValue(string name) {
			this.StoreValueAt(name, false);
		}
		protected internal virtual void StoreValueAt(string name, bool force) {
			string path = this.pathBuilder.ToString();
			// Until the page provider exists, the text found at previousPath is remembered as the
			// source of the page title.
			if (!this.pageProviderCreated && !StringHelper.IsNullOrEmpty(this.previousPath) && this.previousPath.Equals(path)) {
				this.lastValue = this.valueBuilder.ToString();
			}
			// A mapped path always becomes a named column, with null for an empty element. Other
			// text becomes a header only when values are emitted, the call is not forced and a row
			// is open; a trailing marker is then replaced by the element name, so /feed/% becomes
			// /feed/entry.
			if (this.hasPathMap && this.pathMap.ContainsKey(path)) {
				this.outputBuffer.AddColumn(path, (string)this.pathMap.r(path), this.isEmptyValue ? null : this.valueBuilder.ToString());
			} else {
				if (this.emitValues && !force && this.outputBuffer.HasParent()) {
					if (this.hasWildcards && this.wildcardPaths.Contains(path) && path.EndsWith("/" + JsonPathBuilder.WildcardMarker)) {
						path = TextHelper.Substring(path, 0, path.Length - 1) + name;
					}
					this.outputBuffer.AddHeader(path, this.valueBuilder.ToString());
				}
			}
		}
		protected internal virtual void StoreAttribute(string path, string name, string value) {
			this.StoreMapped(path, name, value, false);
		}
		protected internal virtual void StoreMapped(string path, string name, string value, bool force) {
			string columnName = null;
			if (this.hasPathMap && this.pathMap.ContainsKey(path)) {
				this.outputBuffer.AddColumn(path, (string)this.pathMap.r(path), value);
			} else {
				// An unmapped wildcard attribute is named by the attribute name alone only when it
				// sits directly on the row element. The marker is stripped from the path in either
				// case.
				if (this.emitValues && !force && this.outputBuffer.HasParent()) {
					if (this.hasWildcards && path.Contains(JsonPathBuilder.WildcardMarker)) {
						if (path.StartsWith(this.outputBuffer.CurrentPath() + "@")) {
							columnName = name;
						}
						path = StringHelper.Replace(path, JsonPathBuilder.WildcardMarker, "");
					}
					this.outputBuffer.AddColumn(path, columnName, value);
				}
			}
		}
		/// <summary>
		/// Records the length before appending so PopPath can cut back exactly this segment.
		/// </summary>
		protected internal void PushPath(string segment) {
			this.pathDepth++;
			this.pathOffsets[this.pathDepth] = this.pathBuilder.X();
			this.pathBuilder.vQ(segment);
		}
		protected internal void PopPath() {
			// Popping an empty path is ignored.
			if (this.pathDepth < 0) {
				return;
			}
			this.pathBuilder.V(this.pathOffsets[this.pathDepth]);
			this.pathDepth--;
		}
		protected internal virtual void FlushItems() {
			// Each buffered row becomes a read-only work item carrying the current column map. It
			// then goes to itemHandler if one is set, or else to context.PushResult. The page
			// provider is set up before the first row leaves.
			while (this.outputBuffer.HasRows()) {
				this.EnsurePageProvider();
				BuilderState row = this.context.GetWorkItem();
				row.SetReadOnly(true);
				row.SetRow(this.outputBuffer.TakeRow());
				row.SetColumnMap(this.outputBuffer.GetColumns());
				if (this.itemHandler == null) {
					this.context.PushResult();
				} else {
					this.itemHandler.OnEvent(this.context);
				}
			}
		}
		protected internal void EnsurePageProvider() {
			// Runs once, and only after a non-empty lastValue has been captured. The PAGEPROVIDER
			// context property must be a PageProvider.
			if (this.pageProviderCreated || StringHelper.IsNullOrEmpty(this.lastValue)) {
				return;
			}
			PageProvider provider = (PageProvider)this.context.GetContextProperty("PAGEPROVIDER");
			provider.Ln(StringHelper.Ui(this.pageTitleFormat, this.lastValue));
			this.pageProviderCreated = true;
		}
		private void GrowPathOffsets() {
			int length = this.pathOffsets.Length * 2;
			var offsets = new int[length];
			// Copies only the entries up to pathDepth, since higher slots hold no live offsets.
			for (int index = 0; index <= this.pathDepth; index++) {
				offsets[index] = this.pathOffsets[index];
			}
			this.pathOffsets = offsets;
		}
		private string ResolveWildcardPath(string path) {
			// Returns the first pattern, in list order, that StringHelper.es accepts for the path.
			// A pattern ending in the marker must also have the same depth as the path.
			if (this.resolvedPaths.ContainsKey(path)) {
				return (string)this.resolvedPaths.r(path);
			}
			for (int index = 0; index < this.wildcardPaths.h(); index++) {
				if (StringHelper.es((string)this.wildcardPaths.l(index), path)) {
					if (((string)this.wildcardPaths.l(index)).EndsWith(JsonPathBuilder.WildcardMarker) == false || HasSameDepth(path, (string)this.wildcardPaths.l(index))) {
						this.resolvedPaths.s(path, this.wildcardPaths.l(index));
						return (string)this.wildcardPaths.l(index);
					}
				}
			}
			return null;
		}
		private bool HasSameDepth(string path, string pattern) {
			// Both counts start at -1, which cancels out. /feed/entry and /feed/% have equal
			// counts and match; /feed/entry/id does not.
			int pathSlashes = -1;
			int patternSlashes = -1;
			for (int index = 0; index < path.Length; index++) {
				if (path[index] == '/') {
					pathSlashes++;
				}
			}
			for (int index = 0; index < pattern.Length; index++) {
				if (pattern[index] == '/') {
					patternSlashes++;
				}
			}
			return (pathSlashes == patternSlashes);
		}
		public static int DefaultCapacity = ColumnFlattener.MultiModeFirst;
		public static int MaxCapacity = ColumnFlattener.MultiModeJoin;
	}
}

/*
 * Converts a stream of XML element events into rows of column values. Start and end callbacks
 * extend and cut back slash-separated path buffers, look the current path up in several
 * path-to-column maps, and store text and attribute values in the current row, or in a nested row
 * while inside a scope path. When a configured array element closes, its row, or one row per
 * nested row, is queued in pendingNodes. FlushRows then builds display names from scopeNames and
 * passes each queued row to the writer factory or the target writer, in batches when batchSize is
 * positive. Exceptions caught by the event methods are kept in pendingException, and from then on
 * those methods return at once.
 */
using System;

namespace SshTransport
{
	/// <summary>
	/// Handles element events for one document. Rows are arrays indexed through scopeNames, and
	/// cells are keyed by path until FlushRows resolves the display names.
	/// </summary>
	internal class XmlElementWriter : BaseWriter
	{
		private NameMap pathColumns;
		private NameMap xmlPathColumns;
		/// <summary>
		/// Column name mapped to the values found outside any array. MergePendingValues copies
		/// every one of them into each queued row.
		/// </summary>
		protected internal MultiValueMap<string, ObjectList<string>> pendingValues;
		private NameSet arrayPaths;
		private NameSet scopePaths;
		private NameSet wildcardPaths;
		private NameMap elementColumns;
		private string valueSeparator;
		private NameMap rawXmlColumns;
		/// <summary>
		/// Compared with StringElementValueType and StreamElementValueType to choose
		/// XmlStringWriter or JsonStringWriter for raw captures.
		/// </summary>
		private int valueMode;
		private bool preserveNames;
		private bool autoColumns;
		private bool useXmlPath;
		private char pathSeparator;
		private string namePrefix;
		private bool writeRepeatOrder;
		private bool writeArrayName;
		private string arrayNameColumn;
		private bool lowerCaseNames;
		/// <summary>
		/// When positive, rows are flushed once more than this many are queued, and pendingNodes is
		/// cleared after each flush.
		/// </summary>
		private int batchSize;
		private bool keepBrackets;
		private bool includeAllRows;
		private bool trackAutoPaths;
		private bool keepFirstValue;
		/// <summary>
		/// Maps each column key to its cell index in a row. SetValue gives a new key the next
		/// index, so the indexes follow the order in which keys are first seen.
		/// </summary>
		protected internal NameMap scopeNames;
		protected internal ObjectList2 pendingNodes;
		/// <summary>
		/// Nested rows finished at the end of a scope path. They are merged with currentNode when
		/// the enclosing array element closes.
		/// </summary>
		protected internal ObjectList2 repeatedNodes;
		protected internal ObjectList2 currentNode;
		/// <summary>
		/// Row that receives values while inAttributeScope is set. It is added to repeatedNodes
		/// when the scope element ends.
		/// </summary>
		protected internal ObjectList2 nextNode;
		protected internal TextBuffer valueBuffer;
		protected internal bool isNullValue;
		protected internal TextBuffer xmlPathBuffer;
		protected internal TextBuffer pathBuffer;
		protected internal TextBuffer arrayPathBuffer;
		/// <summary>
		/// Per-depth offsets taken before each element's name is appended, so WriteEndElement can
		/// cut each buffer back to its parent's path.
		/// </summary>
		protected internal int[] xmlPathStarts;
		protected internal int[] pathStarts;
		protected internal int[] arrayPathStarts;
		private int depth;
		private NameMap excludedPaths;
		protected internal string currentPrefix;
		private string elementPath;
		protected internal string arrayBasePath;
		protected internal string arrayKeyPath;
		protected internal string arrayFullPath;
		protected internal bool inArray;
		protected internal bool inAttributeScope;
		internal MultiValueMap<string, TextBuffer> attributeValues;
		internal MultiValueMap<string, TextBuffer> elementValues;
		internal MultiValueMap<string, TextBuffer> pendingAttributes;
		private string attributeFilter;
		private bool inRawXml;
		private XmlStringWriter xmlWriter;
		private JsonStringWriter jsonWriter;
		private TextBuffer rawPathBuffer;
		protected internal ObjectList<int> elementPathStarts;
		/// <summary>
		/// One map per scope depth that counts how often each child name has appeared. PushScope
		/// uses these counts to add [n] suffixes to repeated siblings.
		/// </summary>
		protected internal ParameterCollection<NameMap> pathScopes;
		protected internal int scopeDepth;
		protected internal int nodeCount;
		protected internal int arrayIndex;
		protected internal bool usePrefix;
		private string arrayElementName;
		private NameMap autoPaths;
		private bool useScopePaths;
		private bool trackWildcards;
		private bool usePathColumns;
		private bool useXmlPathColumns;
		private bool useRawXmlColumns;
		private bool useElementColumns;
		private bool matchAttributeFilters;
		/// <summary>
		/// pendingMerged stops MergePendingValues from running twice before a flush. mergedRows
		/// skips a row that was carried over and already merged.
		/// </summary>
		private bool pendingMerged;
		private int mergedRows;
		private NameMap columnKeys;
		protected internal pRg writerFactory;
		internal nsg indexFormatter;
		protected internal Lp targetWriter;
		protected internal Exception pendingException;
		internal ParameterCollection<ColumnMeta> pendingTrees;
		/// <summary>
		/// Indexes in the current row that hold a null from a nil element. A later value at such an
		/// index turns the cell into a list that begins with that null.
		/// </summary>
		internal ObjectList<int> nullIndexes;
		internal bool hasNullIndexes;

		public bool PreserveNames()
		{
			var result = this.preserveNames;
			return result;
		}

		/// <summary>
		/// For each key in scopeNames, takes the display name from the first enabled map that holds
		/// the key, or else the key itself. Unless names are preserved, each '@'-separated part
		/// goes through SecurityHelpers.mz on its own. When two keys yield the same name, the first
		/// index is kept. columnKeys is not cleared here, so names from earlier flushes stay in it.
		/// </summary>
		private NameMap BuildColumnKeys()
		{
			var enumerator = scopeNames.P();
			while (enumerator.hW())
			{
				var key = (string)enumerator.hN();
				var index = (int)scopeNames.K(key);
				string value;
				if (usePathColumns && pathColumns.ContainsKey(key))
				{
					value = (string)pathColumns.K(key);
				}
				else if (useXmlPathColumns && xmlPathColumns.ContainsKey(key))
				{
					value = (string)xmlPathColumns.K(key);
				}
				else if (useRawXmlColumns && rawXmlColumns.ContainsKey(key))
				{
					value = (string)rawXmlColumns.K(key);
				}
				else if (useElementColumns && elementColumns.ContainsKey(key))
				{
					value = (string)elementColumns.K(key);
				}
				else
				{
					value = key;
				}
				if (!PreserveNames())
				{
					// A '@' at position 0 does not count, so such a name takes the else branch as
					// a whole. "order@id" is split into "order" and "id", and each part is
					// converted before being joined again.
					if (value.IndexOf('@') > 0)
					{
						var parts = SecurityHelpers.nz(value, "@");
						var builder = new TextBuffer();
						for (var j = 0; j < parts.Length; j++)
						{
							builder.Ld(SecurityHelpers.mz(parts[j]));
							if (j < parts.Length - 1)
							{
								builder.Ld("@");
							}
						}
						value = builder.ToString();
					}
					else
					{
						value = SecurityHelpers.mz(value);
					}
				}
				// Adds namePrefix only to names without a colon: with prefix "ns", "item" becomes
				// "ns:item" but "a:item" stays as it is.
				if (!SecurityHelpers.mg(namePrefix) && value.IndexOf(':') < 0)
				{
					value = namePrefix + ":" + value;
				}
				if (lowerCaseNames && PreserveNames())
				{
					value = value.ToLower();
				}
				if (!columnKeys.ContainsKey(value))
				{
					columnKeys.w(value, index);
				}
			}
			return columnKeys;
		}

		/// <summary>
		/// Writes every value from pendingValues into each row from mergedRows onward, and with
		/// element columns on, the text of each attributeValues entry as well. Document-level
		/// values therefore repeat on every row.
		/// </summary>
		private void MergePendingValues()
		{
			if (pendingMerged)
			{
				return;
			}
			for (var i = mergedRows; i < pendingNodes.K(); i++)
			{
				var keys = pendingValues.f();
				while (keys.hW())
				{
					var key = (string)keys.hN();
					foreach (string value in pendingValues.H(key))
					{
						SetValue((ObjectList2)pendingNodes.S(i), key, value);
					}
				}
				if (useElementColumns)
				{
					var attributeKeys = attributeValues.f();
					while (attributeKeys.hW())
					{
						var key = (string)attributeKeys.hN();
						SetValue((ObjectList2)pendingNodes.S(i), key, attributeValues.H(key).ToString());
					}
				}
			}
			pendingMerged = true;
		}

		/// <summary>
		/// passNode collects the built nodes in pendingTrees and hands them to targetWriter in one
		/// call. Without it, each node is finished on its own. retainLastObject holds the newest
		/// row back from this flush.
		/// </summary>
		private void FlushRows(bool retainLastObject)
		{
			var passNode = targetWriter != null && batchSize > 0;
			this.MergePendingValues();
			var currentKeys = BuildColumnKeys();
			if (passNode)
			{
				pendingTrees = new ParameterCollection<ColumnMeta>();
			}
			object lastObject = null;
			var count = pendingNodes.K();
			if (count == 0)
			{
				// With no rows queued there is nothing to hold back, and reading the last row
				// would use index -1.
				retainLastObject = false;
			}
			// Example: with batchSize 100 and 101 rows queued, 100 are written and the 101st stays
			// as the only pending row, with mergedRows set to 1.
			if (retainLastObject)
			{
				lastObject = pendingNodes.S(pendingNodes.K() - 1);
				count--;
			}
			for (var i = 0; i < count; i++)
			{
				ColumnMeta node;
				if (passNode)
				{
					node = writerFactory.pk();
				}
				else
				{
					node = writerFactory.px();
				}
				// When names are preserved, the row and the key map are passed whole. Otherwise a
				// child node is built from each key whose index falls inside this row's length,
				// and list cells and string cells go through different calls.
				if (PreserveNames())
				{
					node.he(true);
					node.hW((ObjectList2)pendingNodes.S(i));
					node.hN(currentKeys);
				}
				else
				{
					node.hh("*");
					var child = writerFactory.pk();
					var keys = currentKeys.P();
					var row = (ObjectList2)pendingNodes.S(i);
					var rowLength = row.K();
					while (keys.hW())
					{
						var key = (string)keys.hN();
						var index = (int)currentKeys.K(key);
						if (index < rowLength)
						{
							if (row.S(index) is ObjectList2)
							{
								child.ou(key, (ObjectList2)row.S(index));
							}
							else
							{
								child.oo(key, (string)row.S(index));
							}
						}
					}
					node.hL(child);
				}
				if (targetWriter == null)
				{
					writerFactory.pt();
				}
				else if (!passNode)
				{
					targetWriter.K(writerFactory);
				}
				else
				{
					pendingTrees.Add(node);
				}
			}
			if (passNode)
			{
				targetWriter.P(pendingTrees);
			}
			// Key-map entries whose index is not below scopeNames.i() are added back into
			// scopeNames.
			if (currentKeys.i() > scopeNames.i())
			{
				var keys = currentKeys.P();
				while (keys.hW())
				{
					var key = (string)keys.hN();
					if (currentKeys.K(key) != null)
					{
						var index = (int)currentKeys.K(key);
						if (index >= scopeNames.i())
						{
							scopeNames.w(key, index);
						}
					}
				}
			}
			// Without batching, the queued rows stay in pendingNodes after being written.
			if (batchSize > 0)
			{
				pendingNodes.Clear();
				pendingMerged = false;
				mergedRows = retainLastObject ? 1 : 0;
				if (retainLastObject)
				{
					pendingNodes.Add(lastObject);
				}
			}
		}

		/// <summary>
		/// Called after the element's name has been appended, so objectPath includes this element.
		/// Deeper count maps left over from an earlier sibling's subtree are cleared, so counting
		/// starts again under a new parent.
		/// </summary>
		private void PushScope(string nodeName)
		{
			scopeDepth++;
			var scopeCount = pathScopes.U();
			if (scopeCount < scopeDepth)
			{
				pathScopes.Add(new NameMap());
			}
			else if (scopeDepth < scopeCount)
			{
				for (var i = scopeDepth; i < scopeCount; i++)
				{
					pathScopes.Jh(i).Clear();
				}
			}
			var objectPath = useXmlPath ? xmlPathBuffer.ToString() : pathBuffer.ToString();
			// Array base and scope paths get no index suffix, and their arrayIndex starts at 0.
			if (objectPath.Equals(arrayBasePath) || scopePaths.Contains(objectPath))
			{
				arrayIndex = 0;
			}
			else
			{
				if (usePrefix)
				{
					nodeName = currentPrefix + ":" + nodeName;
				}
				// The first occurrence of a name under a parent gets index 0 and no suffix. The
				// third <item> under the same parent gets 2, so the XML path ends in "/item[2]".
				var index = 0;
				var scope = pathScopes.Jh(scopeDepth - 1);
				if (scope.ContainsKey(nodeName))
				{
					index = (int)scope.K(nodeName);
					index++;
					scope.w(nodeName, index);
				}
				else
				{
					scope.w(nodeName, index);
				}
				arrayIndex = index;
				if (arrayIndex >= 1)
				{
					if (useXmlPath)
					{
						xmlPathBuffer.Ld("[").Ld(arrayIndex).Ld("]");
					}
					if (inRawXml)
					{
						rawPathBuffer.Ld("[").Ld(arrayIndex).Ld("]");
					}
				}
			}
		}

		/// <summary>
		/// Inside an attribute scope or an array, replaces s with the path that follows the array
		/// base. It then turns '/' into pathSeparator (and '[' too, unless keepBrackets) and drops
		/// '.' (and ']' too, unless keepBrackets). With '_', "item[1]/name" becomes "item_1_name".
		/// </summary>
		private string BuildColumnName(string s)
		{
			if (inAttributeScope)
			{
				if (arrayKeyPath.Length <= pathBuffer.K())
				{
					s = PathHelpers.A(pathBuffer, arrayBasePath.Length + 1);
				}
			}
			else if (inArray)
			{
				var pathSum = arrayBasePath.Length;
				// A root array base "/" has no extra separator to skip.
				if (pathSum == 1 && arrayBasePath.Equals("/"))
				{
					s = useXmlPath ? PathHelpers.A(xmlPathBuffer, pathSum) : PathHelpers.A(pathBuffer, pathSum);
				}
				else if (pathSum < (useXmlPath ? xmlPathBuffer.K() : pathBuffer.K()))
				{
					s = useXmlPath ? PathHelpers.A(xmlPathBuffer, pathSum + 1) : PathHelpers.A(pathBuffer, pathSum + 1);
				}
			}
			var xpath2 = new char[s.Length];
			var newIndex = 0;
			for (var i = 0; i < s.Length; i++)
			{
				var c = s[i];
				if (c == '/' || (c == '[' && !keepBrackets))
				{
					xpath2[newIndex] = pathSeparator;
					newIndex++;
				}
				else if (!(c == '.' || (c == ']' && !keepBrackets)))
				{
					xpath2[newIndex] = c;
					newIndex++;
				}
			}
			return new string(xpath2, 0, newIndex);
		}

		/// <summary>
		/// Appends raw text to the current element's value. An earlier failure makes this do
		/// nothing.
		/// </summary>
		public void AppendRawText(string s)
		{
			if (pendingException != null)
			{
				return;
			}
			try
			{
				valueBuffer.Ld(s);
			}
			catch (Exception e)
			{
				pendingException = e;
			}
		}

		/// <summary>
		/// Pushes one element onto every path buffer and may enter array, scope or raw-capture
		/// mode. Each attribute is then routed by the same priority order that WriteEndElement uses
		/// for text.
		/// </summary>
		public void WriteStartElement(string namespaceURI, string localName, string qualifiedName, bool xsiNil)
		{
			if (pendingException != null)
			{
				return;
			}
			// Remembered until the end tag, where a nil element stores "[null]" for element
			// columns and null elsewhere.
			isNullValue = xsiNil;
			// Grows the offset stacks one slot before the depth increment below would run past
			// them.
			if (depth == xmlPathStarts.Length - 1)
			{
				GrowStacks();
			}
			if (usePrefix)
			{
				var prefixColon = qualifiedName.IndexOf(':');
				if (prefixColon > 0)
				{
					currentPrefix = PathHelpers.b(qualifiedName, 0, prefixColon);
				}
			}
			var localColon = localName.IndexOf(':');
			if (localColon > 0)
			{
				localName = PathHelpers.U(localName, localColon + 1);
			}
			try
			{
				// Records the parent path, since this element is not yet appended. Elements that
				// get children are therefore not turned into automatic columns when they end.
				if (trackAutoPaths && autoColumns)
				{
					var objectPath = useXmlPath ? xmlPathBuffer.ToString() : pathBuffer.ToString();
					if (!autoPaths.Contains(objectPath))
					{
						autoPaths.w(objectPath, "");
					}
				}
				var notation = "";
				if (trackWildcards)
				{
					notation = (useXmlPath ? xmlPathBuffer.ToString() : pathBuffer.ToString()) + "/*";
				}
				depth++;
				nodeCount = indexFormatter.b();
				// The offsets are saved before appending. WriteEndElement restores these exact
				// values.
				pathStarts[depth] = pathBuffer.K();
				pathBuffer.Ld("/").Ld(localName);
				if (useXmlPath)
				{
					xmlPathStarts[depth] = xmlPathBuffer.K();
					xmlPathBuffer.Ld("/").Ld(localName);
				}
				if (trackWildcards)
				{
					arrayPathStarts[depth] = arrayPathBuffer.K();
					arrayPathBuffer.Ld("/").Ld(localName);
				}
				if (inRawXml)
				{
					elementPathStarts.Add(rawPathBuffer.K());
					rawPathBuffer.Ld("/").Ld(usePrefix ? currentPrefix + ":" : "").Ld(localName);
				}
				if (useElementColumns)
				{
					elementPath = useXmlPath ? xmlPathBuffer.ToString() : pathBuffer.ToString();
				}
				if (useXmlPath || inRawXml)
				{
					PushScope(localName);
				}
				var currentPath = pathBuffer.ToString();
				if (!inArray)
				{
					// Wildcard match: the array path buffer is rebuilt as the wildcard notation
					// and takes its offsets from xmlPathStarts. arrayFullPath keeps the notation
					// so the base can be restored when the array ends.
					if (trackWildcards && wildcardPaths.Contains(notation))
					{
						arrayFullPath = notation;
						arrayPathBuffer.S(0);
						arrayPathStarts = new int[xmlPathStarts.Length];
						for (var j = 0; j <= depth; j++)
						{
							arrayPathStarts[j] = xmlPathStarts[j];
						}
						arrayPathBuffer.Ld(notation);
						arrayBasePath = currentPath;
						arrayIndex = 0;
						inArray = true;
						arrayElementName = localName;
					}
					else if (arrayPaths.Contains(currentPath) || (useXmlPath && arrayPaths.Contains(xmlPathBuffer.ToString())))
					{
						inArray = true;
						arrayElementName = localName;
						arrayBasePath = currentPath;
						// For an explicitly listed array, the XML path is reset to the plain path,
						// dropping [n] suffixes, so paths inside the array are built without the
						// array's own index.
						xmlPathBuffer.S(0);
						xmlPathBuffer.Ld(currentPath);
						arrayIndex = 0;
					}
				}
				// Starting a scope path sends later values to nextNode instead of currentNode
				// until this element ends.
				if (useScopePaths && scopePaths.Contains(currentPath))
				{
					inAttributeScope = true;
					arrayKeyPath = currentPath;
					arrayIndex = 0;
				}
				// Raw capture starts only inside an array, for an element listed in rawXmlColumns.
				// The raw path restarts at this element, and the writer chosen by valueMode is
				// created or reset.
				if (useRawXmlColumns && !inRawXml && inArray)
				{
					if (rawXmlColumns.ContainsKey(currentPath) || rawXmlColumns.ContainsKey(arrayPathBuffer.ToString()))
					{
						inRawXml = true;
						rawPathBuffer.S(0);
						elementPathStarts.Clear();
						elementPathStarts.Add(rawPathBuffer.K());
						rawPathBuffer.Ld("/").Ld(usePrefix ? currentPrefix + ":" : "").Ld(localName);
						PushScope(localName);
						if (valueMode == StringElementValueType)
						{
							if (xmlWriter == null)
							{
								xmlWriter = new XmlStringWriter();
							}
							else
							{
								xmlWriter.V();
							}
							xmlWriter.S(false);
						}
						else if (valueMode == StreamElementValueType)
						{
							if (jsonWriter == null)
							{
								jsonWriter = new JsonStringWriter();
							}
							else
							{
								jsonWriter.q();
							}
							jsonWriter.n(true);
						}
					}
				}
				for (var i = 0; i < nodeCount; i++)
				{
					string key1 = null;
					// key2 may carry [n] suffixes, key3 is the plain path, and key4 is the
					// element-column path. Each is followed by '@' and indexFormatter.q(i), while
					// indexFormatter.b(i) supplies the stored value.
					var key2 = (useXmlPath ? xmlPathBuffer.ToString() : currentPath) + "@" + indexFormatter.q(i);
					var key3 = currentPath + "@" + indexFormatter.q(i);
					var key4 = useElementColumns ? elementPath + "@" + indexFormatter.q(i) : "";
					if (usePathColumns && pathColumns.ContainsKey(key2))
					{
						// Outside arrays, a mapped attribute goes to pendingValues and so reaches
						// every row. Inside an array it is written under its path key and named at
						// flush time.
						if (!inArray)
						{
							key1 = (string)pathColumns.K(key2);
							if (!pendingValues.ContainsKey(key1))
							{
								pendingValues.U(key1, new ObjectList<string>());
							}
							pendingValues.H(key1).Add(indexFormatter.b(i));
							key1 = null;
						}
						else
						{
							key1 = key2;
						}
					}
					else if (usePathColumns && inAttributeScope && pathColumns.ContainsKey(currentPath))
					{
						key1 = key3;
					}
					else if (useElementColumns && (elementColumns.ContainsKey(key4) || (elementColumns.ContainsKey(key3) && !excludedPaths.ContainsKey(key3))))
					{
						key1 = key4;
						// An empty mapped name falls back to the plain path. Repeated values are
						// joined with valueSeparator and written when the scope or array closes.
						if (SecurityHelpers.mg((string)elementColumns.K(key4)))
						{
							key1 = key3;
						}
						if (inAttributeScope)
						{
							if (pendingAttributes.ContainsKey(key1))
							{
								pendingAttributes.H(key1).Ld(valueSeparator).Ld(indexFormatter.b(i));
							}
							else
							{
								pendingAttributes.U(key1, new TextBuffer(indexFormatter.b(i)));
							}
						}
						else if (inArray)
						{
							if (elementValues.ContainsKey(key1))
							{
								elementValues.H(key1).Ld(valueSeparator).Ld(indexFormatter.b(i));
							}
							else
							{
								elementValues.U(key1, new TextBuffer(indexFormatter.b(i)));
							}
						}
						else
						{
							if (attributeValues.ContainsKey(key1))
							{
								attributeValues.H(key1).Ld(valueSeparator).Ld(indexFormatter.b(i));
							}
							else
							{
								attributeValues.U(key1, new TextBuffer(indexFormatter.b(i)));
							}
						}
						key1 = null;
					}
					else if ((autoColumns || inRawXml) && inArray)
					{
						key1 = BuildColumnName("/") + "@" + indexFormatter.q(i);
						if (usePrefix && !SecurityHelpers.mg(currentPrefix))
						{
							key1 = currentPrefix + ":" + key1;
						}
					}
					// During raw capture, attributes reach the capture only in string mode, and
					// are never written to the row directly.
					if (key1 != null)
					{
						if (inRawXml)
						{
							if (valueMode == StringElementValueType)
							{
								WriteRawValue(rawPathBuffer.ToString() + "@" + indexFormatter.q(i), indexFormatter.b(i));
							}
						}
						else
						{
							WriteAttribute(key1, indexFormatter.b(i));
						}
					}
					// Remembers a "[@name=value]" suffix when a path column is defined for the
					// path plus that suffix. WriteEndElement uses it to match the element's text.
					if (matchAttributeFilters)
					{
						var suffix = "[@" + indexFormatter.q(i) + "=" + indexFormatter.b(i) + "]";
						key2 = (useXmlPath ? xmlPathBuffer.ToString() : currentPath) + suffix;
						key3 = currentPath + suffix;
						if (pathColumns.ContainsKey(key2) || pathColumns.ContainsKey(key3))
						{
							attributeFilter = suffix;
						}
					}
				}
			}
			catch (Exception e)
			{
				pendingException = e;
			}
			// Clears the value, so text that came before a child element is not kept. A parent's
			// value is only the text after its last child.
			valueBuffer.S(0);
		}

		/// <summary>
		/// Chooses at most one column for the element's text, in a fixed priority order. It then
		/// closes array or scope rows that end here and cuts the path buffers back to the parent.
		/// </summary>
		public void WriteEndElement(string namespaceURI, string localName, string qualifiedName, bool xsiNil)
		{
			if (pendingException != null)
			{
				return;
			}
			// Balances the scopeDepth increment made by PushScope in WriteStartElement.
			if (useXmlPath || inRawXml)
			{
				scopeDepth--;
			}
			if (localName.IndexOf(':') > 0)
			{
				localName = PathHelpers.U(localName, localName.IndexOf(':') + 1);
			}
			var objectPath = pathBuffer.ToString();
			var objectPathAsArray = useXmlPath ? xmlPathBuffer.ToString() : objectPath;
			var repeatOrder = "";
			try
			{
				string column = null;
				// ResolveColumn returns null outside arrays after putting the value in
				// pendingValues, so no row cell is written there.
				if (usePathColumns && pathColumns.ContainsKey(objectPathAsArray))
				{
					column = ResolveColumn(pathColumns, objectPathAsArray);
					// With writeRepeatOrder, an extra "xml:repeatElementOrder" column receives the
					// mapped name next to the value.
					if (writeRepeatOrder)
					{
						repeatOrder = (string)pathColumns.K(objectPathAsArray);
					}
				}
				else if (useXmlPathColumns && xmlPathColumns.ContainsKey(objectPath))
				{
					column = ResolveColumn(xmlPathColumns, objectPath);
					if (writeRepeatOrder)
					{
						repeatOrder = (string)xmlPathColumns.K(objectPath);
					}
				}
				else if (useElementColumns && (elementColumns.ContainsKey(elementPath) || (elementColumns.ContainsKey(objectPath) && !excludedPaths.ContainsKey(objectPath))))
				{
					column = elementPath;
					if (SecurityHelpers.mg((string)elementColumns.K(elementPath)))
					{
						column = objectPath;
					}
					if (inAttributeScope)
					{
						if (pendingAttributes.ContainsKey(column))
						{
							pendingAttributes.H(column).Ld(valueSeparator).Ld(isNullValue ? "[null]" : valueBuffer.ToString());
						}
						else
						{
							pendingAttributes.U(column, new TextBuffer(isNullValue ? "[null]" : valueBuffer.ToString()));
						}
					}
					else if (inArray)
					{
						if (elementValues.ContainsKey(column))
						{
							elementValues.H(column).Ld(valueSeparator).Ld(isNullValue ? "[null]" : valueBuffer.ToString());
						}
						else
						{
							elementValues.U(column, new TextBuffer(isNullValue ? "[null]" : valueBuffer.ToString()));
						}
					}
					else
					{
						if (attributeValues.ContainsKey(column))
						{
							attributeValues.H(column).Ld(valueSeparator).Ld(isNullValue ? "[null]" : valueBuffer.ToString());
						}
						else
						{
							attributeValues.U(column, new TextBuffer(isNullValue ? "[null]" : valueBuffer.ToString()));
						}
					}
					column = null;
				}
				else if (usePathColumns && inAttributeScope && pathColumns.ContainsKey(objectPath))
				{
					column = objectPath;
					if (writeRepeatOrder)
					{
						repeatOrder = (string)pathColumns.K(objectPath);
					}
				}
				else if (usePathColumns && inArray && !SecurityHelpers.mg(arrayFullPath) && pathColumns.ContainsKey(arrayPathBuffer.ToString()))
				{
					column = arrayPathBuffer.ToString();
					if (writeRepeatOrder)
					{
						repeatOrder = (string)pathColumns.K(arrayPathBuffer.ToString());
					}
				}
				else if (matchAttributeFilters && (pathColumns.ContainsKey(objectPathAsArray + attributeFilter) || pathColumns.ContainsKey(objectPath + attributeFilter)))
				{
					if (pathColumns.ContainsKey(objectPathAsArray + attributeFilter))
					{
						column = ResolveColumn(pathColumns, objectPathAsArray + attributeFilter);
						if (writeRepeatOrder)
						{
							repeatOrder = (string)pathColumns.K(objectPathAsArray + attributeFilter);
						}
					}
					else
					{
						column = ResolveColumn(pathColumns, objectPath + attributeFilter);
						if (writeRepeatOrder)
						{
							repeatOrder = (string)pathColumns.K(objectPath + attributeFilter);
						}
					}
				}
				else if (autoColumns && inArray)
				{
					// Elements recorded in autoPaths had children and get no automatic column.
					if (!(trackAutoPaths && autoPaths.ContainsKey(objectPathAsArray)))
					{
						column = BuildColumnName("/");
						if (valueBuffer.K() > 0)
						{
							// Cutting the trailing '_' and the index lets repeated siblings with
							// text share one column, and SetValue gathers their values into a
							// list.
							var size = "_" + SecurityHelpers.mu(arrayIndex);
							if (arrayIndex > 0 && column.EndsWith(size))
							{
								column = PathHelpers.b(column, 0, column.Length - size.Length);
							}
						}
						if (usePrefix && !SecurityHelpers.mg(currentPrefix))
						{
							column = currentPrefix + ":" + column;
						}
						if (writeRepeatOrder)
						{
							repeatOrder = column;
						}
					}
				}
				// While capturing, the element's text goes to the raw writer instead of the row.
				if (inRawXml)
				{
					WriteRawValue(rawPathBuffer.ToString(), isNullValue ? null : valueBuffer.ToString());
				}
				else if (column != null)
				{
					WriteAttribute(column, isNullValue ? null : valueBuffer.ToString());
					if (writeRepeatOrder)
					{
						WriteAttribute("xml:repeatElementOrder", repeatOrder);
					}
				}
				// The array element is closing. Buffered element values go into the row first.
				if (inArray && objectPath.Equals(arrayBasePath))
				{
					var keys = elementValues.f();
					while (keys.hW())
					{
						var key = (string)keys.hN();
						WriteAttribute(key, elementValues.H(key).ToString());
					}
					elementValues.Clear();
					inArray = false;
					// Each nested row produces one output row. It starts from currentNode's cells:
					// empty cells take the nested value, and occupied cells become lists that hold
					// both. For example, [A, null] with [B, y] gives [[A, B], y].
					if (repeatedNodes.K() > 0)
					{
						currentNode.O(scopeNames.i());
						if (writeArrayName)
						{
							WriteAttribute(arrayNameColumn, arrayElementName);
						}
						for (var i = 0; i < repeatedNodes.K(); i++)
						{
							var row = new ObjectList2();
							var repeated = (ObjectList2)repeatedNodes.S(i);
							row.K(currentNode);
							var length = repeated.K();
							if (length > currentNode.K())
							{
								row.O(length);
							}
							for (var j = 0; j < length; j++)
							{
								if (row.S(j) == null)
								{
									row.D(repeated.S(j), j);
								}
								else if (repeated.S(j) != null)
								{
									var existing = row.S(j);
									if (existing is ObjectList2)
									{
										if (repeated.S(j) is ObjectList2)
										{
											((ObjectList2)existing).K((ObjectList2)repeated.S(j));
										}
										else
										{
											((ObjectList2)existing).Add((string)repeated.S(j));
										}
									}
									else
									{
										var merged = new ObjectList2();
										merged.Add((string)existing);
										if (repeated.S(j) is ObjectList2)
										{
											merged.K((ObjectList2)repeated.S(j));
										}
										else
										{
											merged.Add((string)repeated.S(j));
										}
										row.D(merged, j);
									}
								}
							}
							pendingNodes.Add(row);
						}
						repeatedNodes = new ObjectList2();
					}
					else if (includeAllRows || !useScopePaths)
					{
						if (SecurityHelpers.mg(arrayFullPath) || !(arrayBasePath + "/*").Equals(arrayFullPath))
						{
							currentNode.O(scopeNames.i());
							if (writeArrayName)
							{
								WriteAttribute(arrayNameColumn, arrayElementName);
							}
							pendingNodes.Add(currentNode);
						}
					}
					// The newest row is held back when a batch is flushed.
					if (batchSize > 0 && pendingNodes.K() > batchSize)
					{
						FlushRows(true);
					}
					currentNode = new ObjectList2();
					nullIndexes.Clear();
					hasNullIndexes = false;
					if (!SecurityHelpers.mg(arrayFullPath))
					{
						arrayBasePath = PathHelpers.b(arrayFullPath, 0, arrayFullPath.Length - 2);
					}
				}
				else if (inAttributeScope && objectPath.Equals(arrayKeyPath))
				{
					var keys = pendingAttributes.f();
					while (keys.hW())
					{
						var key = (string)keys.hN();
						WriteAttribute(key, pendingAttributes.H(key).ToString());
					}
					pendingAttributes.Clear();
					inAttributeScope = false;
					arrayKeyPath = "";
					repeatedNodes.Add(nextNode);
					nextNode = new ObjectList2();
					nullIndexes.Clear();
					hasNullIndexes = false;
				}
			}
			catch (Exception e)
			{
				pendingException = e;
			}
			// Compares the last path segment with the closing name. A mismatch records a
			// SerializationException, but the buffers are still cut back.
			if (!PathHelpers.A(pathBuffer, pathStarts[depth] + 1).Equals(localName))
			{
				pendingException = new SerializationException("MIRORELXmlBaseFireEndElement", "Unbalanced element tag: " + PathHelpers.A(pathBuffer, pathStarts[depth] + 1));
			}
			pathBuffer.S(pathStarts[depth]);
			if (useXmlPath)
			{
				xmlPathBuffer.S(xmlPathStarts[depth]);
			}
			if (trackWildcards)
			{
				arrayPathBuffer.S(arrayPathStarts[depth]);
			}
			depth--;
			if (inRawXml)
			{
				var last = elementPathStarts.n() - 1;
				if (last >= 0)
				{
					rawPathBuffer.S(elementPathStarts.V(last));
					elementPathStarts.m(last);
				}
			}
			if (useElementColumns)
			{
				elementPath = useXmlPath ? xmlPathBuffer.ToString() : pathBuffer.ToString();
			}
			// Resets the per-element state, so the parent starts collecting its own trailing text.
			currentPrefix = "";
			isNullValue = false;
			valueBuffer.S(0);
		}

		/// <summary>
		/// Several text events for one element are joined in valueBuffer.
		/// </summary>
		public void WriteText(string prefix, string data)
		{
			if (pendingException != null)
			{
				return;
			}
			valueBuffer.Ld(data);
		}

		/// <summary>
		/// Processing instructions, entity references, document types, WriteEvdeFen, comments,
		/// whitespace and attribute-text events are accepted and ignored. Attributes are read in
		/// WriteStartElement instead.
		/// </summary>
		public void WriteProcessingInstruction(string text)
		{
		}

		public void WriteEntityReference(int code, string name)
		{
		}

		public void WriteDocumentType(string name, string[] values)
		{
		}

		public void WriteEvdeFen(string text)
		{
		}

		public void WriteComment(string text)
		{
		}

		public void WriteWhitespace(string text)
		{
		}

		public void WriteAttributeText(string name, string text)
		{
		}

		public void WriteSignificantWhitespace(string text)
		{
		}

		/// <summary>
		/// Outside arrays, adds the current value (null if nil) to pendingValues under the mapped
		/// name and returns null. Inside an array, it returns the path key so the value lands in
		/// the row.
		/// </summary>
		private string ResolveColumn(NameMap map, string key)
		{
			if (!inArray)
			{
				var column = (string)map.K(key);
				if (!pendingValues.ContainsKey(column))
				{
					pendingValues.U(column, new ObjectList<string>());
				}
				pendingValues.H(column).Add(isNullValue ? null : valueBuffer.ToString());
				return null;
			}
			return key;
		}

		/// <summary>
		/// Values go to the nested row while in a scope path, and to the array row otherwise.
		/// </summary>
		protected internal virtual void WriteAttribute(string key, string value)
		{
			if (inAttributeScope)
			{
				SetValue(nextNode, key, value);
			}
			else
			{
				SetValue(currentNode, key, value);
			}
		}

		/// <summary>
		/// Finds or assigns the key's index and grows the row to fit it. A first value fills the
		/// cell. Later values make a list, except that with keepFirstValue a second value on a
		/// single cell is dropped. A cell that is already a list always takes the new value.
		/// </summary>
		private void SetValue(ObjectList2 arr, string key, string value)
		{
			var existingIndex = scopeNames.K(key);
			int index;
			if (existingIndex == null)
			{
				index = scopeNames.i();
				scopeNames.w(key, index);
			}
			else
			{
				index = (int)existingIndex;
			}
			if (index >= arr.K())
			{
				arr.O(index + 1);
			}
			var current = arr.S(index);
			if (current == null)
			{
				// A value arriving where a nil element left null becomes [null, value], so the nil
				// occurrence keeps its place.
				var ix = hasNullIndexes ? nullIndexes.IndexOf(index) : -1;
				if (ix >= 0)
				{
					var values = new ObjectList2();
					values.Add((object)null);
					values.Add(value);
					arr.D(values, index);
					nullIndexes.m(ix);
					if (nullIndexes.n() == 0)
					{
						hasNullIndexes = false;
					}
				}
				else
				{
					arr.D(value, index);
					if (value == null)
					{
						nullIndexes.Add(index);
						hasNullIndexes = true;
					}
				}
			}
			else if (current is ObjectList2)
			{
				((ObjectList2)current).Add(value);
			}
			else if (!keepFirstValue)
			{
				var values = new ObjectList2();
				values.Add((string)current);
				values.Add(value);
				arr.D(values, index);
			}
		}

		/// <summary>
		/// When the first '[' after position 0 comes before any '/', the text from that '[' up to
		/// the following '@' or '/' is left out, so the path no longer shows the capture root's
		/// index. The value then goes to the active raw writer.
		/// </summary>
		private void WriteRawValue(string objectPath2, string value)
		{
			var firstBracket = objectPath2.IndexOf('[', 1);
			var firstSlash = objectPath2.IndexOf('/', 1);
			var firstAt = objectPath2.IndexOf('@', 1);
			if (firstBracket > 0 && (firstSlash < 0 || firstBracket < firstSlash))
			{
				if (firstAt > 0 && firstSlash < 0)
				{
					objectPath2 = PathHelpers.b(objectPath2, 0, firstBracket) + PathHelpers.U(objectPath2, firstAt);
				}
				else
				{
					objectPath2 = PathHelpers.b(objectPath2, 0, firstBracket) + (firstSlash > 0 ? PathHelpers.U(objectPath2, firstSlash) : "");
				}
			}
			if (valueMode == StringElementValueType)
			{
				xmlWriter.w(objectPath2, value);
			}
			else if (valueMode == StreamElementValueType)
			{
				jsonWriter.x(objectPath2, value, Lt<LA>.C);
			}
			var objectPath = pathBuffer.ToString();
			var objectPathAsArray = arrayPathBuffer.ToString();
			// Ends the capture when the capture root's own element (not an attribute) closes. The
			// whole captured text is written as a single column and the writer is reset.
			if (inArray && (rawXmlColumns.ContainsKey(objectPath) || rawXmlColumns.ContainsKey(objectPathAsArray)) && firstAt < 0)
			{
				if (valueMode == StringElementValueType)
				{
					if (rawXmlColumns.ContainsKey(objectPath))
					{
						WriteAttribute((string)rawXmlColumns.K(objectPath), xmlWriter.ToString());
					}
					else
					{
						WriteAttribute((string)rawXmlColumns.K(objectPathAsArray), xmlWriter.ToString());
					}
					xmlWriter.V();
				}
				else if (valueMode == StreamElementValueType)
				{
					if (rawXmlColumns.ContainsKey(objectPath))
					{
						WriteAttribute((string)rawXmlColumns.K(objectPath), jsonWriter.ToString());
					}
					else
					{
						WriteAttribute((string)rawXmlColumns.K(objectPathAsArray), jsonWriter.ToString());
					}
					jsonWriter.q();
				}
				inRawXml = false;
			}
		}

		/// <summary>
		/// Doubles all three offset stacks and copies the entries up to the current depth. They are
		/// replaced together, so they always have the same length.
		/// </summary>
		private void GrowStacks()
		{
			var newLength = xmlPathStarts.Length * 2;
			var localXmlPathStarts = new int[newLength];
			var localPathStarts = new int[newLength];
			var localArrayPathStarts = new int[newLength];
			for (var i = 0; i <= depth; i++)
			{
				localXmlPathStarts[i] = xmlPathStarts[i];
				localPathStarts[i] = pathStarts[i];
				localArrayPathStarts[i] = arrayPathStarts[i];
			}
			xmlPathStarts = localXmlPathStarts;
			pathStarts = localPathStarts;
			arrayPathStarts = localArrayPathStarts;
		}

		public static string XmlFormat = "xml";
		public static string JsonFormat = "json";
		/// <summary>
		/// valueMode values: 0 builds raw captures with XmlStringWriter, and 1 builds them with
		/// JsonStringWriter.
		/// </summary>
		private static int StringElementValueType = 0;
		private static int StreamElementValueType = 1;
	}
}

/*
 * Turns a stream of nested enter/exit path events and keyed values into flat rows, with one
 * numbered column per distinct key. EnterPath and LeavePath build a tree of PathNode objects that
 * mirrors the nesting. RegisterColumn, reached through AddColumn and AddHeader, maps each key to a
 * column index and stores the value in the current node's cells. When LeavePath returns to the
 * root, FlattenTree walks the tree, pushes each ancestor's cells down into its descendants' rows
 * and detaches the nodes, leaving finished rows for HasRows and TakeRow. Column names and key
 * indexes can be shared between instances through SetColumns, and writes to them then take a lock.
 */
using System;

namespace ODataProvider
{
	internal class ColumnFlattener
	{
		/// <summary>
		/// Chooses how a second value for the same column in one row is kept: MultiModeJoin appends
		/// it to the text after valueSeparator, while the other mode turns the cell into an
		/// EventQueue holding every value.
		/// </summary>
		protected internal static int MultiModeFirst = 0;
		protected internal static int MultiModeJoin = 1;
		/// <summary>
		/// PathModeWildcard changes NormalizePath's naming (the name after '@', and '@' replaced by
		/// the separator) and adds a check on leaf cells in CollectRows.
		/// </summary>
		protected internal static int PathModeDefault = 0;
		protected internal static int PathModeWildcard = 1;
		private int pathMode = PathModeDefault;
		private int multiValueMode = MultiModeFirst;
		private char separator = '.';
		private string valueSeparator = ",";
		private bool lowerCase = true;
		private bool collectHeaders = false;
		/// <summary>
		/// Set by SetColumns; when true, Reset keeps column names and key indexes, and StoreColumn
		/// and StoreIndex write under a lock.
		/// </summary>
		private bool sharedColumns = false;
		private NameValueStore columns;
		private bool reuseColumns = false;
		private PathNode currentNode;
		private ItemCollection<EventQueue> rows;
		private StringDictionary<string, int> columnIndexes;
		/// <summary>
		/// Column indexes registered while each path was current, keyed by path; MergeRow and
		/// CloneRowWith copy only these indexes from a node's cells. The "" key holds root-level
		/// indexes stashed by EnterPath.
		/// </summary>
		private StringDictionary<string, ItemCollection<int>> pathIndexes;
		/// <summary>
		/// Indexes whose cell in the current node was set to null, so that a later value there
		/// counts as a second value and not a first; hasEmptyIndexes is cleared once none remain.
		/// </summary>
		internal ItemCollection<int> emptyIndexes = new ItemCollection<int>();
		internal bool hasEmptyIndexes = false;
		private ItemCollection<int> currentIndexes;
		private StringDictionary<string, string> headers;

		public ColumnFlattener()
		{
			columns = new NameValueStore();
			currentNode = new PathNode();
			rows = new ItemCollection<EventQueue>();
			columnIndexes = new StringDictionary<string, int>();
			pathIndexes = new StringDictionary<string, ItemCollection<int>>();
			headers = new StringDictionary<string, string>();
		}

		public void SetPathMode(int mode)
		{
			pathMode = mode;
		}

		public void SetMultiValueMode(int mode)
		{
			multiValueMode = mode;
		}

		public void SetSeparator(char value)
		{
			separator = value;
		}

		public void SetValueSeparator(string value)
		{
			valueSeparator = value;
		}

		public void SetColumns(NameValueStore value)
		{
			columns = value;
			sharedColumns = true;
		}

		public string CurrentPath()
		{
			return currentNode.GetName();
		}

		public NameValueStore GetColumns()
		{
			return columns;
		}

		public StringDictionary<string, string> GetHeaderNames()
		{
			return headers;
		}

		public bool HasRows()
		{
			return rows.r() > 0;
		}

		public EventQueue TakeRow()
		{
			EventQueue first = rows.K(0);
			rows.s(0);
			return first;
		}

		public bool HasParent()
		{
			return !(currentNode.GetParent() == null);
		}

		public void EnterPath(string path)
		{
			// A path seen before reuses its index list; re-entering the path that is already
			// current adds no node, so its values keep going to the same node.
			if (pathIndexes.ContainsKey(path))
			{
				currentIndexes = pathIndexes.e(path);
				if (currentNode.GetName().Equals(path))
				{
					return;
				}
			}
			else
			{
				// At the root, indexes gathered before the first path would be lost when
				// currentIndexes is replaced, so they are kept under the empty-path key.
				if (!HasParent() && currentIndexes != null && currentIndexes.r() > 0)
				{
					pathIndexes.O("", currentIndexes);
				}
				currentIndexes = new ItemCollection<int>();
				pathIndexes.O(path, currentIndexes);
			}
			PathNode newNode = new PathNode();
			newNode.SetName(path);
			newNode.SetParent(currentNode);
			currentNode.AddChild(newNode);
			currentNode = newNode;
		}

		public void ExitPath()
		{
			LeavePath(currentNode.GetName());
		}

		/// <summary>
		/// The path argument is not used; the tree always steps up one level from the current node,
		/// and nothing happens at the root.
		/// </summary>
		public void LeavePath(string path)
		{
			if (!HasParent())
			{
				return;
			}
			currentNode = currentNode.GetParent();
			if (hasEmptyIndexes)
			{
				foreach (int index in currentIndexes)
				{
					emptyIndexes.F(index);
				}
				if (emptyIndexes.r() == 0)
				{
					hasEmptyIndexes = false;
				}
			}
			// Below the root, the parent path's index list becomes current again; back at the
			// root, the whole tree is flattened into rows and the index list is dropped.
			if (HasParent())
			{
				currentIndexes = pathIndexes.e(currentNode.GetName());
			}
			else
			{
				FlattenTree(currentNode);
				currentIndexes = null;
			}
		}

		public void AddHeader(string key, string value)
		{
			AddColumn(key, null, value);
		}

		public void AddColumn(string key, string name, string value)
		{
			RegisterColumn(key, null, name, value);
		}

		public void RegisterColumn(string key, string prefix, string name, string value)
		{
			int index;
			// A known key keeps its first index, so every later value for it lands in the same
			// column.
			if (columnIndexes.ContainsKey(key))
			{
				index = columnIndexes.e(key);
			}
			else
			{
				index = -1;
				if (StringHelper.IsNullOrEmpty(name))
				{
					name = StringHelper.bq(NormalizePath(key));
				}
				if (!StringHelper.IsNullOrEmpty(prefix))
				{
					name = prefix + name;
				}
				if (lowerCase)
				{
					name = name.ToLower();
				}
				// With reuseColumns, a new key whose derived name already exists takes that column
				// instead of a new one.
				if (reuseColumns && columns.ContainsKey(name))
				{
					index = (int)columns.r(name);
					StoreIndex(key, index);
				}
				else
				{
					lock (columns)
					{
						string str1 = CurrentPath();
						string str2 = name;
						// On a name clash, path segments are prefixed from the innermost outward.
						// Example: current path "/a/b/c", name "x" taken gives "c.x"; if that is
						// taken too, "b.c.x", then "a.b.c.x", after which no '/' is left and the
						// loop stops.
						while (str1.IndexOf('/') > - 1 && columns.ContainsKey(str2))
						{
							int num = str1.LastIndexOf('/');
							str1 = TextHelper.Substring(str1, 0, num);
							str2 = SanitizePath(CurrentPath().Substring(num + 1), this.separator) + this.separator + name;
							if (lowerCase)
							{
								name = name.ToLower();
							}
						}
						name = str2;
						index = columns.e();
						if (index > columnIndexes.q() && columns.ContainsKey(str2))
						{
							index = (int)columns.r(str2);
						}
						StoreIndex(key, index);
						StoreColumn(name, index);
					}
				}
				// The 250000 ceiling stops a mis-set path from turning every value into its own
				// column.
				if (columns.e() > 250000)
				{
					throw new CompileException("OutputNode", "Too many columns have been identified.  Please ensure your path is set correctly based on the file structure.");
				}
				if (currentIndexes == null)
				{
					currentIndexes = new ItemCollection<int>();
				}
				// Recording the index under the current path is what lets MergeRow and
				// CloneRowWith carry this column down from the node.
				currentIndexes.Add(index);
				if (collectHeaders)
				{
					// Maps the column name back to the key it came from.
					headers.O(lowerCase ? name.ToLower() : name, key);
				}
			}
			SetValue(currentNode, index, columns.e(), value);
		}

		private void StoreColumn(string name, int index)
		{
			if (sharedColumns)
			{
				lock (columns)
				{
					columns.s(lowerCase ? name.ToLower() : name, index);
					return;
				}
			}
			columns.s(lowerCase ? name.ToLower() : name, index);
		}

		private void StoreIndex(string key, int index)
		{
			if (sharedColumns)
			{
				lock (columnIndexes)
				{
					columnIndexes.O(key, index);
					return;
				}
			}
			columnIndexes.O(key, index);
		}

		public void ClearColumn(string key)
		{
			if (columnIndexes.ContainsKey(key))
			{
				int num = columnIndexes.e(key);
				currentNode.GetCells().h(null, num);
				if (!HasParent())
				{
					for (int index = 0; index < rows.r(); ++index)
					{
						rows.K(index).h(null, num);
					}
				}
			}
		}

		private void SetValue(PathNode node, int index, int size, string value)
		{
			PutValue(node.GetCells(), index, size, value, true);
			// Only at the root are already flattened rows still open to new values, and there each
			// one receives the value too.
			if (HasParent())
			{
				return;
			}
			for (int n = 0; n < rows.r(); ++n)
			{
				PutValue(rows.K(n), index, size, value, false);
			}
		}

		private void PutValue(EventQueue row, int index, int size, string value, bool isCurrent)
		{
			if (size >= row.F())
			{
				row.Capacity = size;
				row.vQ(size);
			}
			object vSvalue = row.vS(index);
			// An empty cell whose index was recorded as set to null is a second value: it becomes
			// "[null]" joined with the new value, or a pair of null and the new value.
			if (vSvalue == null)
			{
				int position = -1;
				if (isCurrent)
				{
					position = hasEmptyIndexes ? emptyIndexes.IndexOf(index) : -1;
				}
				if (position >= 0)
				{
					if (multiValueMode == MultiModeJoin)
					{
						if (value == null)
						{
							value = "[null]";
						}
						row.h("[null]" + valueSeparator + value, index);
					}
					else
					{
						EventQueue dim = new EventQueue(2);
						dim.Add(null);
						dim.Add(value);
						row.h(dim, index);
					}
					if (isCurrent)
					{
						emptyIndexes.q(position);
						if (emptyIndexes.r() == 0)
						{
							hasEmptyIndexes = false;
						}
					}
				}
				else
				{
					// A stored null looks the same as an unset cell when read back, so the index
					// goes into emptyIndexes to tell them apart.
					row.h(value, index);
					if (isCurrent && value == null)
					{
						emptyIndexes.Add(index);
						hasEmptyIndexes = true;
					}
				}
			}
			else
			{
				// An existing list just grows; a single earlier value is either joined with the
				// new one as text or turned into a two-element list.
				if (vSvalue is EventQueue)
				{
					((EventQueue) vSvalue).Add(value);
				}
				else if (multiValueMode == MultiModeJoin)
				{
					if (value == null)
					{
						value = "[null]";
					}
					row.h(((string) vSvalue) + valueSeparator + value, index);
				}
				else
				{
					EventQueue dim = new EventQueue(2);
					dim.Add(((string) vSvalue));
					dim.Add(value);
					row.h(dim, index);
				}
			}
		}

		private void FlattenTree(PathNode node)
		{
			CollectRows(node, rows, null);
		}

		/// <summary>
		/// Each child's new rows get this node's column values merged in. A leaf becomes a row of
		/// its own cells, or, when previous rows exist, one clone of each previous row combined
		/// with its cells.
		/// </summary>
		private void CollectRows(PathNode node, ItemCollection<EventQueue> target, ItemCollection<EventQueue> previous)
		{
			int n = node.GetChildren().r();
			if (n > 0)
			{
				// A sealed node groups its children by name run. Example: children a, a, b where
				// the a's yield rows R1 and R2: when b starts, previous = [R1, R2], and leaf b
				// yields R1+b and R2+b.
				if (node.IsSealed())
				{
					ItemCollection<EventQueue> arrayList = new ItemCollection<EventQueue>();
					string str2 = node.GetChildren().K(0).GetName();
					for (int childIndex = 0; childIndex < n; ++childIndex)
					{
						PathNode nodeByIndex = node.GetChildren().K(childIndex);
						if (!str2.Equals(nodeByIndex.GetName()))
						{
							previous = arrayList;
							arrayList = new ItemCollection<EventQueue>();
							str2 = nodeByIndex.GetName();
						}
						int size = arrayList.r();
						CollectRows(nodeByIndex, arrayList, previous);
						// The range from size on is exactly the rows this child just produced.
						for (int i = size; i < arrayList.r(); ++i)
						{
							MergeRow(arrayList.K(i), node.GetCells(), node.GetName());
						}
					}
					// Only the last name group is appended to target; earlier groups reach it only
					// through combinations built from previous.
					int n2 = arrayList.r();
					for (int n3 = 0; n3 < n2; ++n3)
					{
						target.Add(arrayList.K(n3));
					}
					arrayList.Clear();
				}
				else
				{
					for (int index = 0; index < n; ++index)
					{
						int size = target.r();
						CollectRows(node.GetChildren().K(index), target, previous);
						for (int i = size; i < target.r(); ++i)
						{
							MergeRow(target.K(i), node.GetCells(), node.GetName());
						}
					}
				}
			}
			else if (previous != null)
			{
				int m = previous.r();
				for (int k = 0; k < m; ++k)
				{
					target.Add(CloneRowWith(previous.K(k), node.GetCells(), node.GetName()));
				}
			}
			else if (pathMode == PathModeWildcard)
			{
				if (node.GetCells().F() > 0)
				{
					target.Add(node.GetCells());
				}
			}
			else
			{
				target.Add(node.GetCells());
			}
			// Once its rows are collected, the node's links are cut.
			node.Detach();
		}

		/// <summary>
		/// Builds a new row from source, then sets only the columns registered under path from
		/// cells, writing null for indexes at or past the end of cells; the row is widened to fit
		/// the last registered index.
		/// </summary>
		private EventQueue CloneRowWith(EventQueue source, EventQueue cells, string path)
		{
			EventQueue dim = new EventQueue();
			dim.vv(source);
			int size = cells.F();
			if (size > dim.F())
			{
				dim.vQ(size);
			}
			ItemCollection<int> indexes = pathIndexes.e(path);
			if (indexes != null)
			{
				int count = indexes.r();
				if ((count > 0) && indexes.K(count - 1) >= dim.F())
				{
					dim.vQ(indexes.K(count - 1) + 1);
				}
				foreach (int index in indexes)
				{
					if (index >= size)
					{
						dim.h(null, index);
					}
					else
					{
						dim.h(cells.vS(index), index);
					}
				}
			}
			return dim;
		}

		/// <summary>
		/// Works like CloneRowWith, but writes into row itself.
		/// </summary>
		private void MergeRow(EventQueue row, EventQueue cells, string path)
		{
			int size = cells.F();
			if (size > row.F())
			{
				row.vQ(size);
			}
			ItemCollection<int> indexes = pathIndexes.e(path);
			if (indexes != null)
			{
				int count = indexes.r();
				if ((count > 0) && indexes.K(count - 1) >= row.F())
				{
					row.vQ(indexes.K(count - 1) + 1);
				}
				foreach (int index in indexes)
				{
					if (size <= index)
					{
						row.h(null, index);
					}
					else
					{
						row.h(cells.vS(index), index);
					}
				}
			}
		}

		public void Reset()
		{
			// Shared columns outlive a reset, so that other instances keep the same numbering.
			if (!sharedColumns)
			{
				columns = new NameValueStore();
				columnIndexes.Clear();
			}
			rows.Clear();
			pathIndexes.Clear();
			if (currentIndexes != null)
			{
				currentIndexes.Clear();
			}
			currentNode.Detach();
			currentNode = new PathNode();
		}

		public string NormalizePath(string path)
		{
			string str = "/";
			if (HasParent())
			{
				int nodeSlash = currentNode.GetName().LastIndexOf('/');
				int lastIndexOf = path.LastIndexOf('/');
				if (nodeSlash == lastIndexOf)
				{
					if (pathMode == PathModeWildcard)
					{
						if (lastIndexOf == 0)
						{
							str = TextHelper.Substring(path, 1);
						}
						else
						{
							int num = (path.LastIndexOf('@') + 1);
							if (num > lastIndexOf)
							{
								str = TextHelper.Substring(path, num);
								return SanitizePath(str, this.separator);
							}
						}
					}
					else if (path.EndsWith("/*"))
					{
						str = TextHelper.Substring(path, 0, lastIndexOf);
						lastIndexOf = str.LastIndexOf('/');
						str = TextHelper.Substring(str, lastIndexOf + 1);
					}
					else
					{
						str = TextHelper.Substring(path, lastIndexOf + 1);
					}
				}
				if (lastIndexOf > nodeSlash && lastIndexOf != (path.Length - 1))
				{
					str = TextHelper.Substring(path, nodeSlash + 1);
					if (pathMode != PathModeWildcard || currentNode.GetName().Length > 1)
					{
						str = TextHelper.Substring(str, str.IndexOf('/') + 1);
					}
				}
			}
			else
			{
				str = path;
			}
			if (pathMode == PathModeWildcard && str.IndexOf('@') > 0)
			{
				str = StringHelper.Replace(str, "@", this.separator + "");
			}
			return SanitizePath(str, this.separator);
		}

		/// <summary>
		/// Rewrites a path into a column name. Example with '.': "a/b[0]" becomes "a.b.0", since
		/// '[' maps to the separator and ']' is dropped.
		/// </summary>
		public static string SanitizePath(string path, char replacement)
		{
			char[] chars = new char[path.Length];
			int index = 0;
			bool openBracket = false;
			for (int i = 0; i < path.Length; ++i)
			{
				char aChar = path[i];
				if ((aChar == '/') || (aChar == '\\'))
				{
					// A '/' or '\' right after a kept '\' replaces that backslash, so "a\/b"
					// yields "a/b" and "\\" yields a single '\'; the flag stops that '\' from
					// escaping the next character.
					if (!((index != 0) && (chars[index - 1] == '\\' && !openBracket)))
					{
						chars[index] = (aChar == '\\') ? '\\' : replacement;
						++index;
					}
					else
					{
						chars[--index] = aChar;
						++index;
						openBracket = true;
						continue;
					}
				}
				else
				{
					if (aChar == '[')
					{
						chars[index] = replacement;
						++index;
					}
					else
					{
						if (aChar != ']')
						{
							chars[index] = aChar;
							++index;
						}
					}
				}
				openBracket = false;
			}
			return new string(chars, 0, index);
		}
	}
}

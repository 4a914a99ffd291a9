/*
 * Two stream handlers turn XML element events into flattened key/value output. XmlStreamIndexed
 * follows each opened and closed element and gathers the values of configured indexed paths and
 * nested lists into per-key string lists in hashSets. Those lists are concatenated and written
 * through j.q when the record element closes, on a flush, or when a nested list gives way to a
 * different child. XmlStreamFlatten builds a PathNode tree for each root-level record as elements
 * open and close, then walks the trees in batches and writes simple, nested and repeated values.
 * In both classes, an exception caught during an event is stored in Q, and later element events
 * return at once while Q is set.
 */
using System;
using System.Collections.Generic;

namespace GoogleSheets
{
	/// <summary>
	/// <b>INTERNAL </b> This manages items in flattened format.
	/// </summary>
	internal class XmlStreamIndexed : IndexedStreamBase
	{

		/// <summary>
		/// Set only through SetActive; while false, ResetValueMap also drops pendingKeys and
		/// hash-set tracking, and the open-list handling in WriteElement is skipped.
		/// </summary>
		private bool active;
		private bool allowNested;

		/// <summary>
		/// True only when IndexPaths found a non-empty indexedPaths map; it gates all sequence
		/// tracking in WriteElement and the hash-set write in FlushPending.
		/// </summary>
		private bool hasIndexedPaths;
		private ObjectMap indexedPaths;

		/// <summary>use column indexes. </summary>
		protected internal bool hasIndexedName;

		/// <summary>should we also present the name without the [0] </summary>
		protected internal bool hasZeroIndex;

		/// <summary>flag to use flatten presentation for JSON item arrays. </summary>
		protected internal bool hasBracketSuffix;

		/// <summary>tracking sequences for rowkeys. </summary>
		private PathStack sequenceTracker;
		/// <summary>
		/// Maps a key to the strings gathered for it, in arrival order; WriteHashSets joins each
		/// list with no separator and then empties the whole map.
		/// </summary>
		private KeyIndexMap<string, GrowableList<string>> hashSets;
		/// <summary>
		/// Copy of the keys of N, each with an empty value, made in LoadValueMap; entries are
		/// removed as values arrive, and once it is empty, tracking stops.
		/// </summary>
		private ObjectMap pendingKeys;

		/// <summary>handling continuations, do not reset schemas, cache hashsets. </summary>
		private bool trackHashSets;

		/// <summary>
		/// Names registered as nested list roots in TrackNestedChildren, each mapped to the value
		/// of j.d() at that moment; WriteValue sends values for these names through base.UT
		/// instead.
		/// </summary>
		private KeyIndexMap<string, string> nestedListRoots;

		/// <summary>list of lists when flattening internal lists. </summary>
		private OpenElement openList;
		/// <summary>
		/// Attribute names and values of the last element seen with attributes (when apy is set),
		/// kept in two parallel lists so the same index pairs a name with its value;
		/// TrackNestedChildren replays them onto the sequence tracker.
		/// </summary>
		private GrowableList<string> attributeNames;
		private GrowableList<string> attributeValues;

		/// <summary>Create an XmlStreamIndexed that will send records to the given <see cref="IRequestContext" /> filter.  </summary>
		public XmlStreamIndexed(IRequestContext context) : base(context)
		{
			this.active = false;

			// Passed to every OpenElement created in TrackNestedChildren.
			this.allowNested = true;

			this.hasIndexedName = false;
			this.hasIndexedPaths = false;
			this.hasZeroIndex = false;
			this.indexedPaths = null;
			this.hasBracketSuffix = false;

			this.sequenceTracker = new PathStack();
			this.hashSets = new KeyIndexMap<string, GrowableList<string>>();

			this.pendingKeys = null;
			this.trackHashSets = false;

			this.nestedListRoots = new KeyIndexMap<string, string>();
			this.openList = null;

			this.attributeNames = new GrowableList<string>();
			this.attributeValues = new GrowableList<string>();
		}

		/// <summary>
		/// While active, the pending keys and hash-set tracking survive the reset so a continuation
		/// keeps collecting into the same lists; only an inactive stream clears them.
		/// </summary>
		public override void ResetValueMap(ExpressionList<string> columns)
		{
			base.ResetValueMap(columns);
			if (!this.active)
			{
				this.trackHashSets = false;
				if (this.pendingKeys != null)
				{
					this.pendingKeys.Clear();
				}
				this.pendingKeys = null;
			}
		}

		/// <summary>
		/// Pending hash sets are written before the base flush runs, so their values go out before
		/// whatever the base class writes.
		/// </summary>
		public override void FlushPending()
		{
			if (this.hasIndexedPaths)
			{
				this.WriteHashSets();
			}
			base.FlushPending();
		}

		public override void SetActive(bool value)
		{
			this.active = value;
		}

		/// <summary>
		/// When aqd is set, every key of N becomes a pending key and tracking starts; otherwise
		/// tracking is off and WriteValue takes the plain path.
		/// </summary>
		public override void LoadValueMap(ObjectMap map)
		{
			base.LoadValueMap(map);
			if (this.aqd)
			{
				this.pendingKeys = new ObjectMap(this.N.A());
				KeyEnumerator keys = this.N.F();
				while (keys.HasMoreElements())
				{
					this.pendingKeys.p(keys.NextElement(), "");
				}
				this.trackHashSets = true;
			}
			else
			{
				this.trackHashSets = false;
			}
		}

		public override void IndexPaths(ObjectMap map)
		{
			this.indexedPaths = o(map, this.c, false);
			this.hasIndexedPaths = this.indexedPaths != null && this.indexedPaths.A() > 0;
			if (this.hasIndexedPaths)
			{
				KeyEnumerator keys = this.indexedPaths.F();
				while (keys.HasMoreElements())
				{
					string path = (string)keys.NextElement();
					string attribute = "";
					int at = path.IndexOf('@');
					if (at > 0)
					{
						attribute = path.Substring(at);
						path = path.Substring(0, at);
					}
					if (!this.hasBracketSuffix && path.EndsWith("]"))
					{
						this.hasBracketSuffix = true;
					}
					if (path.IndexOf('[') > 0)
					{
						this.hasIndexedName = true;
						if (path.IndexOf("[0]") < path.Length - 3)
						{
							this.hasZeroIndex = true;
							string plain = path.Replace("[0]", "");
							// A trailing "[0]" is dropped from the target form, so "a[0]/b[0]"
							// maps "a/b" to "a[0]/b".
							if (path.EndsWith("[0]"))
							{
								path = path.Substring(0, path.Length - 3);
							}
							this.aqm.R(plain + attribute, path + attribute);
						}
					}
				}
			}
		}

		/// <summary>
		/// An open list is finalized before the base class sees the new element, so a previous
		/// list's values are written before the new child starts.
		/// </summary>
		public override void WriteElement(string uri, string qName, string localName, bool isEmpty)
		{
			if (this.Q != null)
			{
				return;
			}

			// Captured before the base call so that TrackNestedChildren receives the value as it
			// stood on entry.
			string parentPath = this.r.ToString();

			try
			{
				if (this.active)
				{
					this.FinalizeOpenList(uri, qName, localName, isEmpty);
				}
			}
			catch (Exception ex)
			{
				this.Q = ex;
				return;
			}

			base.WriteElement(uri, qName, localName, isEmpty); // process raw data

			if (!this.j.X())
			{
				return;
			}

			try
			{
				if (this.hasIndexedPaths)
				{
					string path = this.m.ToString();
					if (this.indexedPaths.ContainsKey(path))
					{
						// A path is passed to sequenceTracker.I only when s() is true or d() does
						// not already report it, which keeps a path from being added twice while a
						// sequence is open.
						if (this.sequenceTracker.s() || !this.sequenceTracker.d(path))
						{
							this.sequenceTracker.I(path);
						}
					}

					if (this.hasIndexedName)
					{
						// The same check is repeated for the name form, after mapping it through
						// aqm to its "[0]" form when IndexPaths stored one.
						string name = this.r.ToString();
						if (this.hasZeroIndex)
						{
							if (this.aqm.ContainsKey(name))
							{
								name = this.aqm.m(name);
							}
						}
						if (this.indexedPaths.ContainsKey(name))
						{
							if (this.sequenceTracker.s() || !this.sequenceTracker.d(name))
							{
								this.sequenceTracker.I(name);
							}
						}
						if (this.hasBracketSuffix)
						{
							// Tries the name with the index taken from the second-to-last entry of
							// aqb, for paths configured with a bracket suffix.
							string indexedName = name + "[" + this.aqb.p(this.aqb.E() - 2) + "]";
							if (this.indexedPaths.ContainsKey(indexedName))
							{
								if (this.sequenceTracker.s() || !this.sequenceTracker.d(indexedName))
								{
									this.sequenceTracker.I(indexedName);
								}
							}
						}
					}

					// Once a sequence is open, each element's qName, and its attributes when apy
					// is set, are recorded on the tracker.
					if (!this.sequenceTracker.s())
					{
						this.sequenceTracker.t(qName);
						if (this.apy)
						{
							int count = this.X.C();
							for (int i = 0; i < count; i++)
							{
								this.sequenceTracker.q(this.X.of(i), this.X.oV(i));
							}
						}
					}
				}

				if (this.active)
				{
					this.TrackNestedChildren(parentPath, uri, qName, localName, isEmpty);
				}
			}
			catch (Exception ex)
			{
				this.Q = ex;
			}
		}

		/// <summary>
		/// Drains the sequence tracker into hashSets, adds the open list's text under its key, and
		/// writes every hash set when the closing path equals j.d(), all before the base class
		/// handles the close.
		/// </summary>
		public override void CloseElement(string uri, string qName, string localName, bool isEmpty)
		{
			if (this.Q != null)
			{
				return; // stop processing on errors
			}

			try
			{
				if (!this.sequenceTracker.s())
				{
					this.sequenceTracker.q(this.aqc.ToString());
					this.sequenceTracker.C();
					// Each step groups sequenceTracker.m() under the key O(), appending to an
					// existing list or starting a new one, then moves on with v().
					while (this.sequenceTracker.g())
					{
						if (this.hashSets.ContainsKey(this.sequenceTracker.O()))
						{
							this.hashSets.m(this.sequenceTracker.O()).Add(this.sequenceTracker.m());
						}
						else
						{
							GrowableList<string> list = new GrowableList<string>();
							list.Add(this.sequenceTracker.m());
							this.hashSets.R(this.sequenceTracker.O(), list);
						}
						this.sequenceTracker.v();
					}
				}

				if (this.openList != null)
				{
					this.openList.q(this.aqc.ToString());
					this.openList.p();
					if (this.hashSets.ContainsKey(this.openList.y()))
					{
						this.hashSets.m(this.openList.y()).Add(this.openList.ToString());
					}
					else
					{
						// An open list's text starts a new hash set only when its key is a
						// registered nested list root; other keys are not given a list here.
						if (this.nestedListRoots.ContainsKey(this.openList.y()))
						{
							GrowableList<string> list = new GrowableList<string>();
							list.Add(this.openList.ToString());
							this.hashSets.R(this.openList.y(), list);
						}
					}
				}

				if (this.j.X() && this.hashSets.B() > 0 && this.m.ToString().Equals(this.j.d()))
				{
					this.WriteHashSets();
				}

				base.CloseElement(uri, qName, localName, isEmpty);
			}
			catch (Exception ex)
			{
				this.Q = ex;
			}
		}

		protected internal override void FlushIfPending()
		{
			if (this.j.X() && this.hashSets.B() > 0)
			{
				this.WriteHashSets();
			}
			base.FlushIfPending();
		}

		/// <summary>
		/// PurgeListKeys runs first because it may switch tracking off, which decides whether the
		/// nested-list branch below is taken.
		/// </summary>
		protected internal override void WriteValue(string value)
		{
			this.PurgeListKeys();
			if (this.trackHashSets)
			{
				string name = this.r.ToString();
				if (this.aqm.ContainsKey(name))
				{
					name = this.aqm.m(name);
				}
				if (this.nestedListRoots.ContainsKey(name))
				{
					base.UT(value, true);
					return;
				}
			}
			base.WriteValue(value);
		}

		/// <summary>need to write inlining hashsets and handle list of lists </summary>
		private void WriteHashSets()
		{
			KeyEnumerator keys = this.hashSets.n();
			while (keys.HasMoreElements())
			{
				string key = (string)keys.NextElement();
				GrowableList<string> values = this.hashSets.m(key);
				TextBuilder builder = new TextBuilder();
				foreach (string value in values)
				{
					builder.Append(value);
				}
				this.j.q(key, (string)this.N.O(key), builder.ToString());
			}
			this.hashSets.Clear();
		}

		/// <summary>need to purge after the list chunk is finished </summary>
		private void PurgeListKeys()
		{
			if (this.trackHashSets && this.pendingKeys != null)
			{
				string path = this.m.ToString();
				if (this.pendingKeys.ContainsKey(path))
				{
					this.pendingKeys.Remove(path);
				}
				string name = this.r.ToString();
				if (this.aql)
				{
					if (this.aqm.ContainsKey(name))
					{
						name = this.aqm.m(name);
					}
				}
				if (this.t)
				{
					string indexedName = name + "[" + this.aqb.C() + "]";
					if (this.pendingKeys.ContainsKey(indexedName))
					{
						this.pendingKeys.Remove(indexedName);
					}
				}
				if (this.U)
				{
					if (this.pendingKeys.ContainsKey(name))
					{
						this.pendingKeys.Remove(name);
					}
				}
				if (this.pendingKeys.A() == 0)
				{
					this.pendingKeys = null;
					this.trackHashSets = false;
				}
			}
		}

		/// <summary>handle hash sets for multiple nested children </summary>
		private void FinalizeOpenList(string uri, string qName, string localName, bool isEmpty)
		{
			if (this.trackHashSets)
			{
				if (this.nestedListRoots.B() > 0 && this.openList != null && this.hashSets.ContainsKey(this.openList.y()))
				{
					string childPath;
					if (this.r.K() > 0)
					{
						childPath = this.r.ToString() + (this.aqb.C() > 0 ? "[" + this.aqb.C() + "]" : "") + "/" + qName;
					}
					else
					{
						childPath = this.m.ToString() + "/" + qName;
					}

					if (!this.openList.y().Equals(childPath) && this.hashSets.ContainsKey(this.openList.y()))
					{ // finalize
						GrowableList<string> values = this.hashSets.m(this.openList.y());
						TextBuilder builder = new TextBuilder();
						foreach (string value in values)
						{
							builder.Append(value);
						}
						this.j.q(this.openList.y(), (string)this.N.O(this.openList.y()), builder.ToString());
						this.hashSets.B(this.openList.y());
						this.openList.B();
						this.openList = null;
					}
				}
			}
		}

		/// <summary>handle hash sets for multiple nested children </summary>
		private void TrackNestedChildren(string parentPath, string uri, string qName, string localName, bool isEmpty)
		{
			if (this.trackHashSets)
			{
				bool handled = false;
				if (this.D.Length > this.j.d().Length)
				{
					if (this.l.ContainsKey(this.D))
					{
						if (this.N.ContainsKey(this.D))
						{
							if (this.sequenceTracker.s() || !this.sequenceTracker.d(this.D))
							{
								this.sequenceTracker.I(this.D);
								this.sequenceTracker.p(this.D.Substring(this.D.LastIndexOf('/') + 1), this.sequenceTracker.h() - 1);
								// The attributes replayed here are those saved on an earlier call,
								// because the lists are refilled only further down in this method.
								if (this.attributeNames.m() > 0)
								{
									for (int idx = 0; idx < this.attributeNames.m(); idx++)
									{
										this.sequenceTracker.s(this.attributeNames.K(idx), this.attributeValues.K(idx), this.sequenceTracker.h() - 1);
									}
								}
								this.pendingKeys = null;
								handled = true;
							}
						}

						if (this.U)
						{
							if (this.aql)
							{
								if (this.aqm.ContainsKey(parentPath))
								{
									parentPath = this.aqm.m(parentPath);
								}
							}
							if (this.N.ContainsKey(parentPath))
							{
								if (this.sequenceTracker.s() || !this.sequenceTracker.d(parentPath))
								{
									this.sequenceTracker.I(parentPath);
									this.sequenceTracker.p(this.D.Substring(this.D.LastIndexOf('/') + 1), this.sequenceTracker.h() - 1);
									if (this.attributeNames.m() > 0)
									{
										for (int idx = 0; idx < this.attributeNames.m(); idx++)
										{
											this.sequenceTracker.s(this.attributeNames.K(idx), this.attributeValues.K(idx), this.sequenceTracker.h() - 1);
										}
									}
									this.pendingKeys = null;
									handled = true;
								}
							}
							if (this.t)
							{
								string indexedName = parentPath + "[" + this.aqb.p(this.aqb.E() - 2) + "]";
								if (this.N.ContainsKey(indexedName))
								{
									if (this.sequenceTracker.s() || !this.sequenceTracker.d(indexedName))
									{
										this.sequenceTracker.I(indexedName);
										this.sequenceTracker.p(this.D.Substring(this.D.LastIndexOf('/') + 1), this.sequenceTracker.h() - 1);
										if (this.attributeNames.m() > 0)
										{
											for (int idx = 0; idx < this.attributeNames.m(); idx++)
											{
												this.sequenceTracker.s(this.attributeNames.K(idx), this.attributeValues.K(idx), this.sequenceTracker.h() - 1);
											}
										}
										this.pendingKeys = null;
										handled = true;
									}
								}
							}
						}
					}

					if (this.apy)
					{
						this.attributeNames.Clear();
						this.attributeValues.Clear();
						int count = this.X.C();
						for (int idx = 0; idx < count; idx++)
						{
							this.attributeNames.Add(this.X.of(idx));
							this.attributeValues.Add(this.X.oV(idx));
						}
					}

					// A key handled by the sequence tracker ends any open list, so its values are
					// not gathered a second time as list text.
					if (handled && this.openList != null)
					{
						this.openList.W();
						this.openList = null;
					}
				}

				if (!handled)
				{
					string name = this.r.ToString();
					if (this.aqm.ContainsKey(name))
					{
						name = this.aqm.m(name);
					}
					// A mapped name that is in N, when the current path is not in l, starts a new
					// open list; with a non-zero aqb.C() the name is also registered once as a
					// nested list root, and the text of the list already open is moved into
					// hashSets.
					if (this.N.ContainsKey(name) && !this.l.ContainsKey(this.m.ToString()))
					{
						if (this.aqb.C() > 0)
						{
							if (!this.nestedListRoots.ContainsKey(name))
							{
								this.nestedListRoots.R(name, this.j.d());
								this.j.s(name);
								if (this.openList != null)
								{
									GrowableList<string> list = new GrowableList<string>();
									list.Add(this.openList.ToString());
									this.hashSets.R(this.openList.y(), list);
									this.openList.W();
								}
								this.pendingKeys = null;
							}
						}

						// Replaces any previous open list; its attributes are copied both into the
						// new list and into the saved attribute lists.
						this.openList = new OpenElement(name, this.allowNested);
						this.openList.m(qName);

						if (this.apy)
						{
							this.attributeNames.Clear();
							this.attributeValues.Clear();
							int count = this.X.C();
							for (int idx = 0; idx < count; idx++)
							{
								this.openList.d(this.X.of(idx), this.X.oV(idx));
								this.attributeNames.Add(this.X.of(idx));
								this.attributeValues.Add(this.X.oV(idx));
							}
						}
					}
					else
					{
						if (this.N.ContainsKey(this.m.ToString()))
						{
							if (this.apy)
							{
								this.attributeNames.Clear();
								this.attributeValues.Clear();
								int count = this.X.C();
								for (int idx = 0; idx < count; idx++)
								{
									this.attributeNames.Add(this.X.of(idx));
									this.attributeValues.Add(this.X.oV(idx));
								}
							}
						}
					}
				}

				// As in WriteElement, an open sequence also records this element's qName and
				// attributes.
				if (!this.sequenceTracker.s())
				{
					this.sequenceTracker.t(qName);
					if (this.apy)
					{
						int count = this.X.C();
						for (int idx = 0; idx < count; idx++)
						{
							this.sequenceTracker.q(this.X.of(idx), this.X.oV(idx));
						}
					}
				}
			}
		}
	}

	/// <summary>
	/// <b>INTERNAL </b> Manager class for maintaining XML files hierarchal structure.
	/// </summary>
	internal class XmlStreamFlatten : FlattenStreamBase
	{
		/// <summary>
		/// Zero turns repeated-value indexing off, a negative value indexes every repeat, and a
		/// positive value caps the number of "[n]" paths per repeated path.
		/// </summary>
		protected internal int maxIndexCount;
		protected internal bool allowNested;
		/// <summary>
		/// Number of written records after which FlushTrees may flush without being forced; it is
		/// compared with batchCount.
		/// </summary>
		protected internal int batchLimit;
		/// <summary>
		/// Only repeated values at depths below this limit get "[n]" paths; with 1, only repeats
		/// found directly under a record's top-level walk are indexed.
		/// </summary>
		private int maxDepth;
		private int[] indexBuffer;
		private int lastIndex;
		protected internal PathStack pathSet;
		protected internal PathNode currentTree;
		/// <summary>
		/// When true, repeated values gathered for one path are joined with CRLF.
		/// </summary>
		private bool separateLines;
		protected internal int batchCount;
		protected internal TextBuilder textBuffer;

		/// <summary>
		/// Records each path that was written as a nested or repeated value, each with an empty
		/// value; GetFlattenedValues hands out this same map, so later writes show up in it.
		/// </summary>
		private KeyIndexMap<string, string> flattenedValues;

		/// <summary>instantiate the manager class. </summary>
		public XmlStreamFlatten(IRequestContext context) : base(context)
		{
			this.maxIndexCount = 0;
			this.allowNested = true;
			this.batchLimit = 100;
			this.maxDepth = 1;
			this.pathSet = new PathStack();
			this.textBuffer = new TextBuilder();
			this.indexBuffer = new int[64];
			this.lastIndex = -1;
			this.separateLines = true;
			this.currentTree = new PathNode(true);
			this.batchCount = 0;
			this.j.d(true);
			this.flattenedValues = new KeyIndexMap<string, string>();
		}

		/// <summary>
		/// If b is set, j.X() is true and the current node has a parent, the walk steps up one
		/// level first, so the forced flush starts from the parent node.
		/// </summary>
		public override void CloseFlatten()
		{
			if (this.b && this.j.X() && this.currentTree.F() != null)
			{
				this.currentTree = this.currentTree.F();
			}

			this.FlushTrees(true);
			this.currentTree.L();
			base.CloseFlatten();
		}

		public override KeyIndexMap<string, string> GetIndexedValues()
		{
			KeyIndexMap<string, string> values = this.j.p();
			return values;
		}

		public override KeyIndexMap<string, string> GetFlattenedValues()
		{
			KeyIndexMap<string, string> values = this.flattenedValues;
			return values;
		}

		/// <summary>flatten </summary>
		public override void RejectElementMap(ObjectMap map)
		{
			throw new ApiException("XmlStreamFlatten", "ElementMap is not available here.  Please use XmlStream, XmlStreamIndexed or XmlStreamAggregates");
		}

		/// <summary>
		/// At root level, where the path length equals the length of j.d(), a new child node opens
		/// and becomes current; deeper elements are added to the current node with their
		/// attributes.
		/// </summary>
		public override void OpenFlattenElement(string uri, string qName, string localName, bool isEmpty)
		{
			if (this.Q != null)
			{
				return;
			}

			// With b set, before j.X() is true and at an empty path, a "/" root node is opened
			// first.
			if (this.b && !this.j.X() && this.m.K() == 0)
			{
				this.currentTree = this.currentTree.h("/", "");
			}

			base.OpenFlattenElement(uri, qName, localName, isEmpty); // process raw data

			if (!this.j.X())
			{
				return;
			}

			try
			{
				if (this.m.K() == this.j.d().Length)
				{ // These are root level elements, so store a cache
					this.currentTree = this.currentTree.h(this.m.ToString(), this.aqk);
				}
				else
				{
					this.currentTree.F(this.m.ToString(), this.aqk);
				}

				if (this.apy)
				{
					int count = this.X.C();
					for (int idx = 0; idx < count; idx++)
					{
						this.currentTree.n(this.X.of(idx), this.X.oV(idx));
					}
				}
			}
			catch (Exception ex)
			{
				this.Q = ex;
			}
		}

		/// <summary>
		/// At root level the node is named with the local part of qName, so "ns:row" becomes "row";
		/// after its text is stored, the walk returns to the parent node.
		/// </summary>
		public override void CloseFlattenElement(string uri, string qName, string localName, bool isEmpty)
		{
			if (this.Q != null)
			{
				return; // stop processing on errors
			}

			try
			{
				if (this.j.X())
				{
					if (this.aqc.K() > 0 && this.m.K() == this.j.d().Length)
					{
						this.currentTree.F(this.m.ToString(), qName.IndexOf(':') > 0 ? qName.Substring(qName.IndexOf(':') + 1) : qName);
					}

					this.currentTree.A(this.m.ToString(), this.aqc.ToString());

					if (this.m.K() == this.j.d().Length)
					{ // We've reached the end of the dataset, so go back to parent.
						this.currentTree = this.currentTree.F();
					}
				}
				base.CloseFlattenElement(uri, qName, localName, isEmpty);
			}
			catch (Exception ex)
			{
				this.Q = ex;
			}
		}

		protected internal override void FlushFlatten()
		{
			this.FlushTrees(false);
		}

		/// <summary>
		/// Flushes when forced, or when at least batchLimit records were written and the current
		/// node has no parent; for example, with the limit of 100, records stay in the tree until
		/// the 100th is written at the top level. The counter is reset and the trees are cleared
		/// either way.
		/// </summary>
		protected internal virtual void FlushTrees(bool force)
		{
			if (force || (this.batchCount >= this.batchLimit && this.currentTree.F() == null))
			{
				this.batchCount = 0;
				if (this.currentTree.m())
				{
					GrowableList<PathNode> trees = this.currentTree.t();
					for (int idx = 0; idx < trees.m(); idx++)
					{
						this.FlattenTree(trees.K(idx));
					}
				}

				this.currentTree.v();
			}
		}

		/// <summary>decompose the cache object into the swim file </summary>
		protected internal virtual void FlattenTree(PathNode node)
		{
			this.j.u(node.C());

			KeyIndexMap<string, int> indexes = node.K();
			KeyIndexMap<string, int> counts = new KeyIndexMap<string, int>();
			KeyIndexMap<string, TextBuilder> buffers = new KeyIndexMap<string, TextBuilder>();

			this.WriteAttributes(node.C(), node.R());

			for (int idx = 0; idx < node.j(); idx++)
			{ // cycle through children
				this.FlattenChild(node.p(idx), indexes, counts, buffers, 0);
			}

			if (buffers.B() > 0)
			{
				KeyEnumerator keys = buffers.n();
				while (keys.HasMoreElements())
				{
					string key = (string)keys.NextElement();
					this.WriteSimpleValue(key, buffers.m(key).ToString());
				}
			}

			if (node.m())
			{
				GrowableList<PathNode> children = node.t();
				for (int idx = 0; idx < children.m(); idx++)
				{
					this.FlattenTree(children.K(idx));
				}
			}

			if (this.j.q())
			{
				this.batchCount++;
			}

			this.j.s();
			base.FlushFlatten(); // process hash sets...
		}

		/// <summary>since our cache was partitioned into siblings and objects. </summary>
		private void FlattenChild(IElement element, KeyIndexMap<string, int> indexes, KeyIndexMap<string, int> counts, KeyIndexMap<string, TextBuilder> buffers, int depth)
		{
			this.FlattenPath(element.F(), element, indexes, counts, buffers, depth);
		}

		/// <summary>method to call whenever we are serializing root or child objects </summary>
		protected internal virtual void FlattenPath(string path, IElement element, KeyIndexMap<string, int> indexes, KeyIndexMap<string, int> counts, KeyIndexMap<string, TextBuilder> buffers, int depth)
		{
			// The kind comes from the element's own key, not from the path passed in; an element
			// absent from indexes gets -1 and is written in no branch.
			int kind = indexes.ContainsKey(element.F()) ? indexes.m(element.F()) : -1;
			if (kind == PathNode.s)
			{
				// Only a value whose path has the same length as j.d() goes through
				// WriteIndexedValue, with the element name; all others are simple values.
				if (this.j.X() && this.j.d().Length == path.Length)
				{
					this.WriteIndexedValue(path, element.d(), element.j());
				}
				else
				{
					this.WriteSimpleValue(path, element.j());
				}
				this.WriteAttributes(path, element);
			}
			else if (kind == PathNode.e)
			{
				if (this.allowNested)
				{
					this.WriteAttributes(path, element);
					if (element.K())
					{
						GrowableList<IElement> children = element.dF();
						foreach (IElement child in children)
						{
							this.FlattenPath(path + "/" + child.d(), child, indexes, counts, buffers, depth);
						}
					}
				}
				else
				{
					// Without nesting, the whole element's text is written as one value and the
					// path is noted as flattened.
					this.flattenedValues.R(path, "");
					this.WriteSimpleValue(path, element.j());
				}
			}
			else if (kind == PathNode.X)
			{
				// Every repeat adds its text to the shared buffer for the path, which FlattenTree
				// writes once after all children are walked, even for repeats that get no indexed
				// path.
				this.flattenedValues.R(path, "");
				if (!buffers.ContainsKey(path))
				{
					buffers.R(path, new TextBuilder());
				}
				TextBuilder buffer = buffers.m(path);
				if (this.separateLines && buffer.K() > 0)
				{
					buffer.Append("\r\n");
				}
				buffer.Append(element.j());
				// Example with maxIndexCount 2 and three repeats of "a/b": counts gives 0, 1 and
				// 2, so "a/b[0]" and "a/b[1]" are written, and the third is skipped because 2 < 2
				// fails.
				if (this.HasIndexLimit() && depth < this.maxDepth)
				{
					int index = 0;
					if (!counts.ContainsKey(path))
					{
						counts.R(path, index);
					}
					else
					{
						index = counts.m(path) + 1;
						counts.R(path, index);
					}
					if (this.maxIndexCount < 0 || index < this.maxIndexCount)
					{
						path = path + "[" + index + "]";
						if (!element.K())
						{ // data element
							this.WriteSimpleValue(path, element.v().VJ(0));
							this.WriteAttributes(path, element);
						}
						else if (this.allowNested)
						{ // grouped element
							this.WriteAttributes(path, element);
							foreach (IElement child in element.dF())
							{
								// Children of an indexed repeat go one level deeper, so with
								// maxDepth 1 repeats inside them are buffered but not indexed.
								this.FlattenPath(path + "/" + child.d(), child, indexes, counts, buffers, depth + 1);
							}
						}
						else
						{
							this.flattenedValues.R(path, "");
							this.WriteSimpleValue(path, element.j());
						}
					}
				}
			}
		}

		/// <summary>
		/// Does nothing in this class.
		/// </summary>
		protected internal override void ResetFlatten()
		{
		}

		protected internal override void SkipValue(string value)
		{
		}

		protected internal override void SkipAttribute(string uri, string qName, string localName, bool isEmpty)
		{
		}

		/// <summary>
		/// No action here; it is virtual, so a derived class can react to each flattened value.
		/// </summary>
		protected internal virtual void OnFlattenValue(string path, string value)
		{
		}

		/// <summary>Add a key on file </summary>
		protected internal virtual void WriteSimpleValue(string path, string value)
		{
			this.j.u(path, value);
		}

		/// <summary>add the bulk indexed element </summary>
		protected internal virtual void WriteIndexedValue(string path, string name, string value)
		{
			this.j.q(path, name, value);
		}

		/// <summary>sets attribute values. </summary>
		protected internal void WriteAttributes(string path, IElement element)
		{
			if (this.apy && element.R())
			{
				int count = element.I().d();
				for (int idx = 0; idx < count; idx++)
				{
					this.WriteSimpleValue(path + "@" + element.I().VJ(idx), element.h().VJ(idx));
				}
			}
		}

		/// <summary>
		/// Indexing is on for any non-zero maxIndexCount, including negative values, which
		/// FlattenPath treats as having no cap.
		/// </summary>
		private bool HasIndexLimit()
		{
			bool result = this.maxIndexCount != 0;
			return result;
		}
	}
} // namespace

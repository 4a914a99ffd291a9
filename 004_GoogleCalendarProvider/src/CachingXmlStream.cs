/*
 * While anp.p() is true, values at paths named in a key filter or in the anj map are collected
 * into per-path lists in groupedValues, and each list is later passed to anp.v as one value.
 * WriteElement tests filter paths. While suspended, it also emits a finished pending entry's group
 * and calls TrackElement, which matches mapped paths and registers array keys. EndElement moves
 * collected values into groupedValues and flushes them when Y equals anp.w(). WriteText first
 * calls ReleaseKeys, which ends tracking once every key copied by InitializeCache has been
 * removed. NormalizeKeys must run before elements arrive for the filter to apply.
 */
using System;
using System.Data.SqlTypes;
using System.Xml.Schema;

namespace GoogleCalendarProvider {
	internal class CachingXmlStream : XmlStreamBase {
		/// <summary>
		/// While true, WriteElement runs FlushPendingEntry before the base call and TrackElement
		/// after it, and OnStart leaves the tracking state untouched.
		/// </summary>
		private bool suspended;
		private bool entryFlag;
		/// <summary>
		/// Set by NormalizeKeys only when the filter holds at least one key; a null or empty filter
		/// disables filter matching and the FlushGroups call in CompleteRun.
		/// </summary>
		private bool hasKeyFilter;
		private ObjectDictionary keyFilter;
		/// <summary>
		/// These three flags are derived from filter keys in NormalizeKeys and are only ever set to
		/// true in this class, so once set they stay set.
		/// </summary>
		protected internal bool HasIndexed;
		protected internal bool HasZeroIndex;
		protected internal bool HasArrayItem;
		private KeyTracker keyTracker = new KeyTracker();
		/// <summary>
		/// Each key maps to its collected strings in arrival order; FlushGroups empties the whole
		/// map and FlushPendingEntry removes a single key.
		/// </summary>
		private KeyedRows<string, RecordList<string>> groupedValues = new KeyedRows<string, RecordList<string>>();
		/// <summary>
		/// Holds the anj keys not yet removed by ReleaseKeys; TrackElement sets it to null on a
		/// match or a new array key without turning tracking off, which stops ReleaseKeys from
		/// ending tracking.
		/// </summary>
		private ObjectDictionary remainingKeys;
		private bool tracking;
		/// <summary>
		/// Each path registered here maps to the anp.w() value current when it was added; text at
		/// these paths goes to base.Rq instead of base.WriteText.
		/// </summary>
		private KeyedRows<string, string> arrayKeys = new KeyedRows<string, string>();
		/// <summary>
		/// Built by TrackElement for an unmatched mapped element; EndElement feeds it the closing
		/// text and adds it to groupedValues.
		/// </summary>
		private PendingEntry pendingEntry;
		/// <summary>
		/// Attributes captured from an earlier element, replayed into keyTracker when a later
		/// TrackElement match fires.
		/// </summary>
		private RecordList<string> attributeNames = new RecordList<string>();
		private RecordList<string> attributeValues = new RecordList<string>();

		public override void OnStart(SimpleList<string> names)
		{
			 base.OnStart(names);
			// A suspended stream keeps tracking and remainingKeys across OnStart; otherwise both
			// are reset, and only InitializeCache turns tracking back on.
			if (!suspended)
			{
				tracking = false;
				if (remainingKeys != null)
				{
					remainingKeys.Clear();
				}
				remainingKeys = null;
			}
		}

		public override void CompleteRun()
		{
			// Groups still held are emitted before the base completes, but this step runs only
			// when a key filter exists.
			if (hasKeyFilter)
			{
				FlushGroups();
			}
 
			base.CompleteRun();
		}

		public override void SetSuspended(bool value)
		{
			suspended = value;
		}

		public override void InitializeCache(ObjectDictionary map)
		{
			base.InitializeCache(map);
			// When anu is set, every anj key is copied into remainingKeys with an empty value, and
			// tracking stays on until ReleaseKeys has removed them all.
			if (anu)
			{
				remainingKeys = new ObjectDictionary(anj.U());
				NodeEnumerator keys = anj.H();
				while(keys.bO())
				{
					remainingKeys.H((string) keys.bi(), "");
				}
				tracking = true;
			}
			else
			{
				tracking = false;
			}
		}

		public override void NormalizeKeys(ObjectDictionary map)
		{
			keyFilter = this.j(map, ((XmlSettings) this).x, false);
			hasKeyFilter = this.keyFilter != null && this.keyFilter.U() > 0;
			if (hasKeyFilter)
			{
				NodeEnumerator keys = this.keyFilter.H();
				while(keys.bO())
				{
					string key = (string) keys.bi();
					string suffix = "";
					// Keys may carry an attribute suffix: "a/b[0]@href" is split into "a/b[0]" and
					// "@href", and the suffix is re-appended when registering. A key starting with
					// '@' is not split, since only a position above 0 splits it.
					int at = key.IndexOf('@');
					if (at > 0)
					{
						suffix = StringHelper2.Substring(key, at);
						key = StringHelper2.Substring(key, 0, at);
					}

					if (!HasArrayItem && key.EndsWith("]"))
					{
						HasArrayItem = true;
					}
 
					if (key.IndexOf('[') > 0)
					{
						HasIndexed = true;
						// The test compares the first "[0]" position with Length - 3. "a[0]/b"
						// gives 1 < 3 and is registered, "a/b[0]" gives 3 < 3 and is skipped, and
						// a key with no "[0]" gives -1, which passes whenever the key is at least
						// three characters long.
						if (key.IndexOf("[0]") < key.Length - 3)
						{
							HasZeroIndex = true;
							string plainKey = ConnectionStringUtil.xs(key, "[0]", "");
							if (key.EndsWith("[0]"))
							{
								key = StringHelper2.Substring(key, 0, key.Length - 3);
							}
							// Lookups later pass a path through base.H.ContainsKey and base.H.D,
							// so the first argument here is translated into the second before
							// filter or map checks.
							base.H.x(plainKey + suffix, key + suffix);
						}
					}
 				}
			}
		}

		public override void WriteElement(string uri, string qualifiedName, string localName, bool isEmpty)
		{
			// Once an exception is stored in D, every later element is ignored; errors are kept in
			// D instead of propagating.
			if (D != null)
			{
				return;
			}

			// Captured before base.WriteElement runs, so TrackElement receives the value s held
			// before this element was processed.
			string parentPath = s.ToString();
			try
			{
				if (suspended)
				{
					// A pending group whose path differs from the incoming element is emitted
					// before the base sees the new element.
					FlushPendingEntry(uri, qualifiedName, localName, isEmpty);
				}
			}
			catch (Exception ex)
			{
				D = ex;
				return;
			}

			base.WriteElement(uri, qualifiedName, localName, isEmpty);
			if (anp.p())
			{
				try
				{
					if (hasKeyFilter)
					{
						// Three forms of the element are tested against the filter: Y, then s
						// translated through base.H when HasZeroIndex is set, then s with
						// ano.J(ano.M() - 2) appended, so "a/b" and 3 give "a/b[3]".
						string path = Y.ToString();
						if (keyFilter.ContainsKey(path))
						{
							// The guard skips registering a path that keyTracker.x already reports
							// while keyTracker.J() is false.
							if (keyTracker.J() || !keyTracker.x(path))
							{
								keyTracker.J(path);
							}
						}

						if (HasIndexed)
						{
							string elementPath = s.ToString();
							if (HasZeroIndex && base.H.ContainsKey(elementPath))
							{
								elementPath = base.H.D(elementPath);
							}
							if (keyFilter.ContainsKey(elementPath))
							{
								if (keyTracker.J() || !keyTracker.x(elementPath))
								{
									keyTracker.J(elementPath);
								}
							}
							if (HasArrayItem)
							{
								string indexedPath = elementPath + "[" + ano.J(ano.M() - 2) + "]";
								if (keyFilter.ContainsKey(indexedPath))
								{
									if (keyTracker.J() || !keyTracker.x(indexedPath))
									{
										keyTracker.J(indexedPath);
									}
								}
							}
						}
						// While keyTracker.J() is false, the element name is recorded through K,
						// and when anm is set each attribute name and value is recorded through
						// Rd.
						if (!keyTracker.J())
						{
							keyTracker.K(qualifiedName);
							if (anm)
							{
								for (int count = aoa.T(), index = 0; index < count; index++)
								{
									keyTracker.Rd(aoa.N(index), aoa.v(index));
								}
							}
						}
					}
					if (suspended)
					{
						TrackElement(parentPath, uri, qualifiedName, localName, isEmpty);
					}
				}
				catch (Exception ex)
				{
					D = ex;
				}
			}
		}

		public override void EndElement(string uri, string qualifiedName, string localName, bool isEmpty)
		{
			if (D != null)
			{
				return;
			}
			try
			{
				try
				{
					// Drains keyTracker into groupedValues: each f() value is appended to the list
					// under T(), and the list is created on first use, so repeated keys accumulate
					// in arrival order.
					if (!keyTracker.J())
					{
						keyTracker.c(w.ToString());
						keyTracker.N();
						while(keyTracker.c())
						{
							if (groupedValues.ContainsKey(keyTracker.T()))
							{
								groupedValues.D(keyTracker.T()).Add(keyTracker.f());
							}
							else
							{
								RecordList<string> values = new RecordList<string>();
								values.Add(keyTracker.f());
								groupedValues.x(keyTracker.T(), values);
							}
							keyTracker.K();
						}
					}
					if (pendingEntry != null)
					{
						pendingEntry.L(w.ToString());
						pendingEntry.S();
						// The pending entry joins an existing group, or starts one only if its key
						// is a registered array key; otherwise it is left out of groupedValues.
						if (groupedValues.ContainsKey(pendingEntry.B()))
						{
							groupedValues.D(pendingEntry.B()).Add(pendingEntry.ToString());
						}
						else
						{
							if (arrayKeys.ContainsKey(pendingEntry.B()))
							{
								RecordList<string> values = new RecordList<string>();
								values.Add(pendingEntry.ToString());
								groupedValues.x(pendingEntry.B(), values);
							}
						}
					}
					// Groups are flushed when Y equals anp.w(), before base.EndElement runs.
					if (anp.p() && groupedValues.g() > 0)
					{
						if (Y.ToString().Equals(anp.w()))
						{
							FlushGroups();
						}
					}
					base.EndElement(uri, qualifiedName, localName, isEmpty);
				}
				catch (Exception ex)
				{
					D = ex;
				}
			}
			finally  { }
		}

		protected internal override void FlushPending()
		{
			// Leftover groups are emitted before the base flush, but only while anp.p() is true.
			if (anp.p() && groupedValues.g() > 0)
			{
				FlushGroups();
			}
			base.FlushPending();
		}

		protected internal override void WriteText(string text)
		{
			// ReleaseKeys runs before the tracking test because it may turn tracking off for this
			// very text.
			ReleaseKeys();
			if (tracking)
			{
				string path = s.ToString();
				if (base.H.ContainsKey(path))
				{
					path = base.H.D(path);
				}
				if (arrayKeys.ContainsKey(path))
				{
					// Text at a registered array key goes to base.Rq with true instead of the
					// normal text path.
					base.Rq(text, true);
				}
				else
				{
					base.WriteText(text);
				}
			}
			else
			{
				base.WriteText(text);
			}
		}

		private void FlushGroups()
		{
			// Each group's values go to one TextBuffer through Eh in list order, and the result is
			// passed to anp.v with the key and the anj value for that key; the string cast throws
			// if that value is not a string.
			NodeEnumerator keys = groupedValues.L();
			while(keys.bO())
			{
				string key = (string) keys.bi();
				RecordList<string> values = groupedValues.D(key);
				TextBuffer buffer = new TextBuffer();
				foreach (string value in values)
				{
					buffer.Eh(value);
				}
				anp.v(key, (string) anj.M(key), buffer.ToString());
			}
			// The map is cleared only after every key has been sent.
			groupedValues.Clear();
		}

		private void ReleaseKeys()
		{
			// Removes the Y form, the s form (translated through base.H when base.N is set), and,
			// when base.R is set, the indexed form; "a/b" with ano.I() 2 gives "a/b[2]".
			if (tracking && remainingKeys != null)
			{
				string path = Y.ToString();
				if (remainingKeys.ContainsKey(path))
				{
					remainingKeys.Remove(path);
				}
				string elementPath = s.ToString();
				if (base.N && base.H.ContainsKey(elementPath))
				{
					elementPath = base.H.D(elementPath);
				}
				if (base.R)
				{
					string indexedPath = elementPath + "[" + ano.I() + "]";
					if (remainingKeys.ContainsKey(indexedPath))
					{
						remainingKeys.Remove(indexedPath);
					}
				}
				if (base.S && remainingKeys.ContainsKey(elementPath))
				{
					remainingKeys.Remove(elementPath);
				}
				// Once no keys remain, tracking ends, so later text skips the array-key check and
				// TrackElement returns at once.
				if (remainingKeys.U() == 0)
				{
					remainingKeys = null;
					tracking = false;
				}
			}
		}

		private void FlushPendingEntry(string uri, string qualifiedName, string localName, bool isEmpty)
		{
			// Acts only while tracking with at least one array key and a pending entry whose key
			// already has a group.
			if (tracking && arrayKeys.g() > 0)
			{
				if (pendingEntry != null && groupedValues.ContainsKey(pendingEntry.B()))
				{
					string childPath;
					// With s "a/b", ano.I() 2 and qualifiedName "c", childPath becomes "a/b[2]/c";
					// with ano.I() 0 it becomes "a/b/c".
					if (s.J() > 0)
					{
						childPath = s.ToString() + (ano.I() > 0 ? "[" + ano.I() + "]" : "") + "/" + qualifiedName;
					}
					else
					{
						childPath = this.Y.ToString() + "/" + qualifiedName;
					}
					// When a different path begins, only this entry's group is emitted and
					// removed, then M is called on the entry and it is dropped.
					if (!pendingEntry.B().Equals(childPath) && groupedValues.ContainsKey(pendingEntry.B()))
					{
						RecordList<string> values = groupedValues.D(pendingEntry.B());
						TextBuffer buffer = new TextBuffer();
						foreach (string value in values)
						{
							buffer.Eh(value);
						}
						anp.v(pendingEntry.B(), (string) anj.M(pendingEntry.B()), buffer.ToString());
						groupedValues.o(pendingEntry.B());
						pendingEntry.M();
						pendingEntry = null;
					}
				}
			}
		}

		private void TrackElement(string parentPath, string uri, string qualifiedName, string localName, bool isEmpty)
		{
			if (tracking)
			{
				bool matched = false;
				// Matching happens only when base.O is longer than anp.w().
				if (base.O.Length > anp.w().Length)
				{
					if (anw.ContainsKey(base.O))
					{
						if (anj.ContainsKey(base.O))
						{
							// On a match, keyTracker gets the path and the text after its last '/'
							// ("a/b/c" gives "c"; with no '/' the whole string), plus the stored
							// attributes, all at position keyTracker.x() - 1.
							if (keyTracker.J() || !keyTracker.x(base.O))
							{
								keyTracker.J(base.O);
								keyTracker.Rq(StringHelper2.Substring(base.O, base.O.LastIndexOf('/') + 1), keyTracker.x() - 1);
								if (attributeNames.c() > 0)
								{
									for (int index = 0; index < attributeNames.c(); index++)
									{
										keyTracker.c(attributeNames.S(index), attributeValues.S(index), keyTracker.x() - 1);
									}
								}
								remainingKeys = null;
								matched = true;
							}
						}
						// With base.S set, parentPath is translated through base.H when base.N is
						// set and tested both plain and, under base.R, with ano.J(ano.M() - 2)
						// appended.
						if (base.S)
						{
							if (base.N && base.H.ContainsKey(parentPath))
							{
								parentPath = base.H.D(parentPath);
							}
							if (anj.ContainsKey(parentPath))
							{
								if (keyTracker.J() || !keyTracker.x(parentPath))
								{
									keyTracker.J(parentPath);
									keyTracker.Rq(StringHelper2.Substring(base.O, base.O.LastIndexOf('/') + 1), keyTracker.x() - 1);
									if (attributeNames.c() > 0)
									{
										for (int index = 0; index < attributeNames.c(); index++)
										{
											keyTracker.c(attributeNames.S(index), attributeValues.S(index), keyTracker.x() - 1);
										}
									}
									remainingKeys = null;
									matched = true;
								}
							}
							if (base.R)
							{
								string indexedPath = parentPath + "[" + ano.J(ano.M() - 2) + "]";
								if (anj.ContainsKey(indexedPath))
								{
									if (keyTracker.J() || !keyTracker.x(indexedPath))
									{
										keyTracker.J(indexedPath);
										keyTracker.Rq(StringHelper2.Substring(base.O, base.O.LastIndexOf('/') + 1), keyTracker.x() - 1);
										if (attributeNames.c() > 0)
										{
											for (int index = 0; index < attributeNames.c(); index++)
											{
												keyTracker.c(attributeNames.S(index), attributeValues.S(index), keyTracker.x() - 1);
											}
										}
										remainingKeys = null;
										matched = true;
									}
								}
							}
						}
					}
					// The attribute lists are refreshed only after matching, so the matches above
					// replay attributes captured from an earlier element.
					if (anm)
					{
						attributeNames.Clear();
						attributeValues.Clear();
						int count = aoa.T();
						for (int index = 0; index < count; index++)
						{
							attributeNames.Add(aoa.N(index));
							attributeValues.Add(aoa.v(index));
						}
					}
					if (matched && pendingEntry != null)
					{
						pendingEntry.I();
						pendingEntry = null;
					}
				}
				if (!(matched))
				{
					// Unlike ReleaseKeys, this translation through base.H does not depend on
					// base.N.
					string elementPath = s.ToString();
					if (base.H.ContainsKey(elementPath))
					{
						elementPath = base.H.D(elementPath);
					}
					if (anj.ContainsKey(elementPath) && !(anw.ContainsKey(Y.ToString())))
					{
						// The first time a mapped path arrives with ano.I() above 0, it is
						// registered in arrayKeys and passed to anp.S. Any previous pending entry
						// is seeded as its own group.
						if (ano.I() > 0)
						{
							if (!arrayKeys.ContainsKey(elementPath))
							{
								arrayKeys.x(elementPath, anp.w());
								anp.S(elementPath);
								if (pendingEntry != null)
								{
									RecordList<string> values = new RecordList<string>();
									values.Add(pendingEntry.ToString());
									groupedValues.x(pendingEntry.B(), values);
									pendingEntry.I();
								}
								remainingKeys = null;
							}
						}
						// The new entry replaces any previous one and records the element name
						// and, when anm is set, its attributes.
						pendingEntry = new PendingEntry(elementPath, entryFlag);
						pendingEntry.v(qualifiedName);
						if (anm)
						{
							attributeNames.Clear();
							attributeValues.Clear();
							int count = aoa.T();
							for (int index = 0; index < count; index++)
							{
								pendingEntry.T(aoa.N(index), aoa.v(index));
								attributeNames.Add(aoa.N(index));
								attributeValues.Add(aoa.v(index));
							}
						}
					}
					else
					{
						// When only Y is mapped, the element's attributes are kept for a later
						// match.
						if (anj.ContainsKey(Y.ToString()))
						{
							if (anm)
							{
								attributeNames.Clear();
								attributeValues.Clear();
								int count = aoa.T();
								for (int index = 0; index < count; index++)
								{
									attributeNames.Add(aoa.N(index));
									attributeValues.Add(aoa.v(index));
								}
							}
						}
					}
				}
				// This repeats the keyTracker recording that WriteElement does when a filter
				// exists.
				if (!(keyTracker.J()))
				{
					keyTracker.K(qualifiedName);
					if (anm)
					{
						int count = aoa.T();
						for (int index = 0; index < count; index++)
						{
							keyTracker.Rd(aoa.N(index), aoa.v(index));
						}
					}
				}
			}
		}
	}
}

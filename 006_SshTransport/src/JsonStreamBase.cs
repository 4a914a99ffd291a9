namespace SshTransport
{
	using System;

	/// <summary>
	/// Tracks the path of each element in a buffer, one saved length per level, so closing a name
	/// can cut the path back to where it stood before that level was pushed.
	/// </summary>
	internal class JsonStreamBase : JsonElementWriter
	{
		/// <summary>
		/// Whether any mapped path holds an array index before its end </summary>
		protected internal bool hasPendingRoot;

		/// <summary>
		/// Whether any mapped path ends with an array index </summary>
		protected internal bool inArrayElement;

		/// <summary>
		/// The path of the current element </summary>
		protected internal TextBuffer pathStack;

		/// <summary>
		/// Path lengths saved for each pushed level </summary>
		private int[] levelLengths;

		/// <summary>
		/// The current level </summary>
		private int level;

		/// <summary>
		/// Whether array item counters are written </summary>
		protected internal bool isIndexed;

		/// <summary>
		/// Suffix appended to the names of counter columns </summary>
		protected internal string keySuffix;

		/// <summary>
		/// Length of the root path </summary>
		private int rootPathLength;

		/// <summary>
		/// Prefix of the root counter column name </summary>
		private string namePrefix;

		/// <summary>
		/// How array counters are written: 0 none, 1 per array, 2 aggregated </summary>
		protected internal int writeMode;

		/// <summary>
		/// Separator used in generated column names </summary>
		private string separator;

		/// <summary>
		/// Item counters of the arrays </summary>
		private int[] arrayCounters;

		/// <summary>
		/// Generated counter column names of the arrays </summary>
		private string[] arrayColumnNames;

		/// <summary>
		/// Array paths and their assigned slots </summary>
		private MultiValueMap<string, int> arrayIndexes;

		/// <summary>
		/// Column index of the parent counter </summary>
		private int parentColumnIndex;

		/// <summary>
		/// Sets the two flags once from the mapped paths. A path like "a[2]/b" sets hasPendingRoot,
		/// and "a/b[0]" sets inArrayElement. An index at position zero does not count.
		/// </summary>
		public override void ScanPaths(NameMap names)
		{
			base.ScanPaths(names);
			KeyEnumerator keys;
			string path;
			// The flags stay false when no path map is in use, so the indexed lookups in
			// WriteValue are skipped.
			if (base.p)
			{
				keys = R.P();
				while (keys.hW())
				{
					path = (string) keys.hN();
					if (!inArrayElement && path.EndsWith("]"))
					{
						inArrayElement = true;
					}
					if (!hasPendingRoot && path.IndexOf('[') > 0)
					{
						hasPendingRoot = true;
					}
				}
			}
		}

		public override void WriteName(string name)
		{
			int index;
			// Once an exception is stored, every later name is ignored, so the first failure is
			// the one kept.
			if (this.h != null)
			{
				return;
			}
			base.WriteName(name);
			if (!Q.i())
			{
				return;
			}
			try
			{
				// A path longer than the row path means the element lies inside the row and
				// extends the current path. Otherwise the path is rebuilt from scratch.
				if (pathStack.K() > Q.c().Length)
				{
					if (ahq || ahp)
					{
						// Looks at the entry two below the top. When it is an array, the level is
						// named by the item's position, giving "[3]" for the fourth item.
						index = ahn.a() - 2;
						if (ahn.a(index).Equals("["))
						{
							PushLevel("[", SecurityHelpers.mu(ahn.M(index)), "]");
						}
						else
						{
							// An empty level is still pushed so that the matching PopLevel in
							// CloseName has an entry to remove.
							PushLevel("");
						}
					}
					else
					{
						PushLevel("/", name);
					}
				}
				else
				{
					if (ahq && JsonNames.H(ahn, ahn.a() - 1))
					{
						index = ahn.a() - 2;
						if (ahn.a(index).Equals("["))
						{
							PushLevel("[", SecurityHelpers.mu(ahn.M(index)), "]");
						}
						else
						{
							PushLevel("");
						}
					}
					else
					{
						// Resetting level to -1 before the push makes the rebuilt path start at
						// slot 0 of levelLengths.
						level = -1;
						pathStack.S(0);
						PushLevel(aho.D(ahf));
					}
				}
				if (isIndexed && ahp)
				{
					CountArrayItem();
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		/// <summary>
		/// Value names do not pop a level, because WriteName pushed none for them.
		/// </summary>
		public override void CloseName(string name)
		{
			if (this.h != null)
			{
				return;
			}
			try
			{
				base.CloseName(name);
				if (!SecurityHelpers.mg(name))
				{
					PopLevel();
				}
				if (isIndexed && Q.i() && SecurityHelpers.mg(name))
				{
					// Counters are written only when a value closes directly at the row path.
					if (ahf.K() == Q.c().Length)
					{
						WriteArrayCounters(false);
					}
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		/// <summary>
		/// A value can be written up to three times. First it goes to an indexed column such as
		/// "a/b[0]", then to a column mapped by the full current path, and last through the base
		/// writer.
		/// </summary>
		protected internal override void WriteValue(string value)
		{
			int index;
			string key, path, aggregate;
			if (inArrayElement && SecurityHelpers.mg(value))
			{
				index = ahn.a() - 1;
				key = aho.D(pathStack) + "[" + ahn.M(index) + "]";
				if (R.ContainsKey(key))
				{
					Q.D(key, (string) R.K(key), x);
				}
			}
			if (hasPendingRoot)
			{
				path = aho.D(pathStack);
				if (R.ContainsKey(path))
				{
					Q.D(path, (string) R.K(path), x);
					// For an indexed path that differs in length from the element path, the value
					// is also passed to the base writer. The return below then skips the aggregate
					// handling.
					if (path.IndexOf("[") > 0 && path.Length != ahf.K())
					{
						base.QY(value, true);
					}
					return;
				}
			}
			if (base.o && Q.i())
			{
				if (base.s && ahd.Contains(Q.c()))
				{
					base.WriteValue(value);
					return;
				}
				aggregate = aho.D(pathStack);
				if (!( base.p && R.ContainsKey(aggregate) ))
				{
					Q.n(aggregate, x);
				}
			}
			base.QY(value, true);
		}

		/// <summary>
		/// Emits every finished row. In aggregated mode a row with a prefix but an empty parent
		/// counter is dropped, so only rows that reached a counted array item are kept.
		/// </summary>
		protected internal override void Flush()
		{
			while (Q.f())
			{
				r();
				ColumnMeta meta = base.K.px();
				meta.he(true);
				meta.hW(Q.m());
				meta.hN(Q.S());
				// When parentColumnIndex is still negative, that part of the condition is false.
				if (writeMode != 2 || SecurityHelpers.mg(namePrefix) || parentColumnIndex >= 0 && !SecurityHelpers.mg(meta.hu(parentColumnIndex)))
				{
					if (this.V == null)
					{
						base.K.pt();
					}
					else
					{
						this.V.i(base.K);
					}
				}
			}
		}

		/// <summary>
		/// Pushes a new level onto the current path. </summary>
		/// <param name="part"> Text appended to the path. </param>
		private void PushLevel(string part)
		{
			level++;
			levelLengths[level] = pathStack.K();
			pathStack.Ld(part);
		}

		/// <summary>
		/// Pushes a new level onto the current path. </summary>
		/// <param name="first"> First text appended to the path. </param>
		/// <param name="second"> Second text appended to the path. </param>
		private void PushLevel(string first, string second)
		{
			level++;
			levelLengths[level] = pathStack.K();
			pathStack.Ld(first).Ld(second);
		}

		/// <summary>
		/// Pushes a new level onto the current path. </summary>
		/// <param name="first"> First text appended to the path. </param>
		/// <param name="second"> Second text appended to the path. </param>
		/// <param name="third"> Third text appended to the path. </param>
		private void PushLevel(string first, string second, string third)
		{
			level++;
			levelLengths[level] = pathStack.K();
			pathStack.Ld(first).Ld(second).Ld(third);
		}

		/// <summary>
		/// Removes the last level from the current path. </summary>
		private void PopLevel()
		{
			// A pop with nothing pushed is ignored, so closes above the first level leave the path
			// unchanged.
			if (level < 0)
			{
				return;
			}
			pathStack.S(levelLengths[level]);
			level--;
		}

		/// <summary>
		/// Counts a new array item. </summary>
		private void CountArrayItem()
		{
			WriteArrayCounters(false);
		}

		/// <summary>
		/// Updates the array counters and writes them to their columns. </summary>
		/// <param name="closing"> Whether the current element is being closed. </param>
		private void WriteArrayCounters(bool closing)
		{
			string path;
			int length;
			string prefixKey, counterKey, columnName, arrayPath;
			int slot, other;
			// Mode 0, or indexing turned off, writes no counters at all.
			if (!( isIndexed && writeMode != 0 ))
			{
				return;
			}
			if (pathStack.K() != Q.c().Length && ( !base.s || !ahd.Contains(Q.c()) ))
			{
				return;
			}
			if (writeMode == 2)
			{
				// An empty current path while names are tracked falls back to the element path.
				path = pathStack.K() == 0 && base.s ? aho.D(ahf) : aho.D(pathStack);
				length = path.Length;
				if (length < rootPathLength)
				{
					return;
				}
				// A path exactly as long as the root is a new root item, counted in slot 0. Slot 1
				// counts items one level below it.
				if (length == rootPathLength)
				{
					arrayCounters[0]++;
				}
				else if (path.Length + (closing ? 2 : 0) == Q.c().Length)
				{
					if (!SecurityHelpers.mg(namePrefix))
					{
						prefixKey = path + "/" + namePrefix + keySuffix;
						if (R.ContainsKey(prefixKey))
						{
							Q.D(prefixKey, (string) R.K(prefixKey), SecurityHelpers.mu(arrayCounters[0]));
						}
						else
						{
							Q.D(prefixKey, namePrefix + keySuffix, SecurityHelpers.mu(arrayCounters[0]));
						}
					}
					arrayCounters[1]++;
					counterKey = path + "/" + keySuffix;
					if (R.ContainsKey(counterKey))
					{
						columnName = (string) R.K(counterKey);
						Q.D(counterKey, columnName, SecurityHelpers.mu(arrayCounters[1]));
						// The first counter column found in the row becomes the parent column that
						// Flush checks.
						if (parentColumnIndex < 0 && Q.S().ContainsKey(columnName))
						{
							parentColumnIndex = (int) Q.S().K(columnName);
						}
					}
					else
					{
						Q.D(counterKey, keySuffix, SecurityHelpers.mu(arrayCounters[1]));
						if (parentColumnIndex < 0 && Q.S().ContainsKey(keySuffix))
						{
							parentColumnIndex = (int) Q.S().K(keySuffix);
						}
					}
				}
				else
				{
					// Replaces the last path segment with the array marker, so items of a nested
					// array match the row path.
					arrayPath = PathHelpers.b(path, 0, path.LastIndexOf("/")) + "/" + JsonNames.Y;
					if (Q.c().Equals(arrayPath))
					{
						if (!SecurityHelpers.mg(namePrefix))
						{
							prefixKey = Q.c() + "/" + namePrefix + keySuffix;
							if (R.ContainsKey(prefixKey))
							{
								Q.D(prefixKey, (string) R.K(prefixKey), SecurityHelpers.mu(arrayCounters[0]));
							}
							else
							{
								Q.D(prefixKey, namePrefix + keySuffix, SecurityHelpers.mu(arrayCounters[0]));
							}
						}
						arrayCounters[1]++;
						counterKey = arrayPath + "/" + keySuffix;
						if (R.ContainsKey(counterKey))
						{
							columnName = (string) R.K(counterKey);
							Q.D(counterKey, columnName, SecurityHelpers.mu(arrayCounters[1]));
							if (parentColumnIndex < 0 && Q.S().ContainsKey(columnName))
							{
								parentColumnIndex = (int) Q.S().K(columnName);
							}
						}
						else
						{
							Q.D(counterKey, keySuffix, SecurityHelpers.mu(arrayCounters[1]));
							if (parentColumnIndex < 0 && Q.S().ContainsKey(keySuffix))
							{
								parentColumnIndex = (int) Q.S().K(keySuffix);
							}
						}
					}
				}
			}
			else if (writeMode == 1)
			{
				// Mode 1 gives each distinct row path its own slot and counter in the order first
				// seen. The arrays grow by doubling when the slots run out.
				if (!arrayIndexes.ContainsKey(Q.c()))
				{
					slot = arrayIndexes.i();
					if (slot >= arrayCounters.Length)
					{
						GrowArrays();
					}
					arrayIndexes.U(Q.c(), slot);
					arrayCounters[slot] = 0;
					arrayColumnNames[slot] = JsonKeyEncoder.H(Q.c(), separator, base.s) + separator + keySuffix;
					if (base.s)
					{
						// When names are tracked and a generated column name repeats an earlier
						// one, it is regenerated with the extra flag set.
						for (other = slot - 1; other >= 0; other--)
						{
							if (arrayColumnNames[slot].Equals(arrayColumnNames[other]))
							{
								arrayColumnNames[slot] = JsonKeyEncoder.K(Q.c(), separator, base.s, true) + separator + keySuffix;
								break;
							}
						}
					}
				}
				else
				{
					slot = arrayIndexes.H(Q.c());
				}
				arrayCounters[slot]++;
				if (base.s && ahd.Contains(Q.c()))
				{
					counterKey = Q.c() + "/" + keySuffix;
				}
				else
				{
					// Outside the tracked names the counter key follows the current element path
					// instead of the row path.
					counterKey = aho.D(pathStack) + "/" + keySuffix;
				}
				if (R.ContainsKey(counterKey))
				{
					Q.D(counterKey, (string) R.K(counterKey), SecurityHelpers.mu(arrayCounters[slot]));
				}
				else
				{
					Q.D(counterKey, arrayColumnNames[slot], SecurityHelpers.mu(arrayCounters[slot]));
				}
			}
		}

		/// <summary>
		/// Doubles the size of the array counters and column names. </summary>
		private void GrowArrays()
		{
			// Copies only the slots already assigned. The rest keep default values until they are
			// assigned.
			int size = arrayCounters.Length * 2;
			int[] counters = new int[size];
			string[] names = new string[size];
			for (int index = 0; index < arrayIndexes.i(); index++)
			{
				counters[index] = arrayCounters[index];
				names[index] = arrayColumnNames[index];
			}
			arrayCounters = counters;
			arrayColumnNames = names;
		}
	}

}

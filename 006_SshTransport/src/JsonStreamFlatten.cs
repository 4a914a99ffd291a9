namespace SshTransport
{
	using System;

	/// <summary>
	/// Flattens nested objects and arrays into single columns, either as whole text or as one
	/// column per array position up to minDepth.
	/// </summary>
	internal class JsonStreamFlatten : JsonElementWriter
	{
		/// <summary>
		/// Depth up to which array items are flattened; negative means no limit, zero turns it off </summary>
		protected internal int minDepth;

		/// <summary>
		/// Whether flattening of objects is deferred to their closing </summary>
		protected internal bool deferNames;

		/// <summary>
		/// Tracks the element whose content is flattened. </summary>
		protected internal PathTracker flatTracker;

		/// <summary>
		/// Keys captured inside the flattened element </summary>
		protected internal TextBuffer flatPath;

		/// <summary>
		/// The path of the aggregated element </summary>
		protected internal TextBuffer aggregatePath;

		/// <summary>
		/// Path lengths saved for each pushed level. </summary>
		private int[] levelLengths;

		/// <summary>
		/// The current level. </summary>
		private int level;

		public override MultiValueMap<string, string> GetPathMap()
		{
			MultiValueMap<string, string> map = Q.T();
			return map;
		}

		public override void Initialize(NameMap names)
		{
			// This writer builds its columns from the data as it arrives, so an element map is
			// always rejected.
			throw new SerializationException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
		}

		public override void CaptureFlatKey(string key)
		{
			base.CaptureFlatKey(key);
			try
			{
				if (!flatTracker.O())
				{
					flatPath.Ld(key);
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		public override void OpenFlat(string name)
		{
			int index;
			if (this.h != null)
			{
				return;
			}
			base.OpenFlat(name);
			if (!Q.i())
			{
				return;
			}
			// When names are tracked, an array opening exactly at the row path is not flattened.
			if (this.s && ahq && Q.i() && ahf.K() == Q.c().Length)
			{
				return;
			}
			try
			{
				if (flatTracker.O())
				{
					if (ahp && !deferNames)
					{
						// Only elements deeper than the row path are flattened. An element at the
						// row path itself remains a row.
						if (ahf.K() > Q.c().Length)
						{
							flatTracker.H(ahf.ToString());
						}
					}
					else if (ahq)
					{
						if (ahf.K() > Q.c().Length)
						{
							flatTracker.H(ahf.ToString());
							if (HasDepthLimit())
							{
								if (aggregatePath.K() > 0)
								{
									PushLevel("/" + ahn.a(ahn.a() - 2));
								}
								else
								{
									PushLevel(ahf.ToString());
								}
							}
						}
					}
				}
				else
				{
					if (aggregatePath.K() > 0)
					{
						if (ahq || ahp)
						{
							index = ahn.a() - 2;
							// Skips the entries that pass the JsonNames.G check to find the array
							// whose position names this level.
							while (JsonNames.G(ahn, index))
							{
								index--;
							}
							if (IsWithinDepth(ahn.M(index)))
							{
								if (ahn.a(index).Equals("["))
								{
									PushLevel("[" + ahn.M(index) + "]");
								}
								else
								{
									PushLevel("");
								}
								// Whole-element capture starts only at the first nesting level, so
								// inner elements join the outer text.
								if (flatTracker.K() < 2)
								{
									if (ahp && !deferNames)
									{
										flatTracker.H(aggregatePath.ToString());
									}
									else if (ahq && HasDepthLimit())
									{
										flatTracker.H(aggregatePath.ToString());
									}
								}
							}
							else
							{
								// Past the depth limit, the aggregate path is cleared, so later
								// items add no positioned columns.
								level = -1;
								aggregatePath.S(0);
							}
						}
						else
						{
							PushLevel("/" + name);
						}
					}
				}
				if (!flatTracker.O())
				{
					if (ahq)
					{
						flatTracker.b(ahn.a(ahn.a() - 2));
					}
					else if (ahp)
					{
						flatTracker.D(ahn.a(ahn.a() - 2));
					}
				}
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
		}

		public override void CloseFlat(string name)
		{
			bool isValue;
			int index;
			try
			{
				isValue = SecurityHelpers.mg(name);
				if (!flatTracker.O())
				{
					if (name.Equals("]"))
					{
						flatTracker.U();
						if (flatTracker.X())
						{
							StoreValue(flatTracker.G(), flatTracker.T());
							flatTracker.r();
							ahl = false;
						}
					}
					else if (name.Equals("}"))
					{
						flatTracker.S();
						if (flatTracker.X())
						{
							StoreValue(flatTracker.G(), flatTracker.T());
							flatTracker.r();
						}
					}
					else if (isValue || ahn.M() != 0 && ahn.M() != 1)
					{
						if (flatTracker.K() < 2 && aggregatePath.K() > 0)
						{
							if (isValue)
							{
								index = ahn.M(ahn.a() - 1);
								if (IsWithinDepth(index))
								{
									// With minDepth 2, items 0 and 1 become "p[0]" and "p[1]", and
									// item 2 is left out.
									StoreValue(aggregatePath.ToString() + "[" + index + "]", base.x);
								}
							}
							else
							{
								StoreValue(aggregatePath.ToString(), base.x);
							}
						}
						if (!flatTracker.X())
						{
							flatTracker.G(name, flatPath.ToString());
						}
					}
				}
				else
				{
					if (isValue && ahf.K() == Q.c().Length)
					{
						index = ahn.M(ahn.a() - 1);
						if (IsWithinDepth(index))
						{
							StoreValue(ahf.ToString() + "[" + index + "]", base.x);
						}
					}
				}
				if (!isValue)
				{
					// Only containers pushed a level, so values must not pop one.
					PopLevel();
				}
				base.CloseFlat(name);
			}
			catch (Exception ex)
			{
				this.h = ex;
			}
			finally
			{
				// The keys captured for one element are cleared after every close, even after a
				// failure.
				flatPath.S(0);
			}
		}

		protected internal override void WriteFlatValue(string value)
		{
			string path = aho.D(ahf);
			// Records the current value when the path equals the stored path and the ahm flag is
			// not set.
			if (!( ahm || SecurityHelpers.mg(ahe) || !ahe.Equals(path) ))
			{
				this.U = base.x;
			}
			if (Q.i() && flatTracker.O())
			{
				Q.n(ahf.ToString(), base.x);
			}
		}

		/// <summary>
		/// Stores a value in the current row. </summary>
		/// <param name="name"> The path of the value. </param>
		/// <param name="value"> The value to store. </param>
		protected internal virtual void StoreValue(string name, string value)
		{
			Q.n(name, value);
		}

		/// <summary>
		/// Returns whether flattening of array items is turned on. </summary>
		/// <returns> True if the depth setting is not zero. </returns>
		private bool HasDepthLimit()
		{
			bool disabled = this.minDepth == 0;
			return !disabled;
		}

		/// <summary>
		/// Returns whether an array item lies within the depth setting. </summary>
		/// <param name="position"> The position of the item. </param>
		/// <returns> True if the item is included. </returns>
		private bool IsWithinDepth(int position)
		{
			// A negative minDepth includes every position. With minDepth 0, position 0 is not
			// below it, so nothing is included.
			bool included = this.minDepth < 0 || position < this.minDepth;
			return included;
		}

		/// <summary>
		/// Pushes a new level onto the aggregated path. </summary>
		/// <param name="part"> Text appended to the path. </param>
		private void PushLevel(string part)
		{
			level++;
			this.levelLengths[level] = aggregatePath.K();
			aggregatePath.Ld(part);
		}

		/// <summary>
		/// Removes the last level from the aggregated path. </summary>
		private void PopLevel()
		{
			if (level < 0)
			{
				return;
			}
			aggregatePath.S(this.levelLengths[level]);
			level--;
		}
	}

}

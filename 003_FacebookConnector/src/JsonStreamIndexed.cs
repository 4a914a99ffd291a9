/*
 * Tracks the current JSON path in PathBuffer as a stack of segments, so values can be matched
 * against ajz paths, including ones ending in '[n]'. ProcessKey pushes a segment for each key or
 * array index, and EndToken pops one for each non-empty token. ProcessValue looks up the buffered
 * path in ajz, writes any match into Y and otherwise falls back to tv or the base class. When
 * IsAggregated is set, UpdateCounters writes row counters under KeyName, either one per Y.G() path
 * (Mode 1) or as an outer and inner count measured from rootLength (Mode 2). FlushPending then
 * sends each ready row on.
 */
using System;
using System.Data.SqlTypes;
namespace FacebookConnector
{
	internal class JsonStreamIndexed : JsonStream
	{
		/// <summary>
		/// Set in LoadTokens from the shape of ajz's keys; this class never clears it.
		/// </summary>
		protected internal bool PendingArrayRoot;
		protected internal bool IsAggregated;
		protected internal string KeyName;
		protected internal int Mode;
		protected internal TextBuilder PathBuffer;
		protected internal bool ExpectingRoot;
		private int rootLength;
		private string indexPrefix;
		private int[] markStack;
		private int markTop;
		private string separator;
		/// <summary>
		/// In Mode 2, slots 0 and 1 hold the outer and inner counts; in Mode 1, counterSlots maps
		/// each Y.G() path to a slot of counters and counterNames.
		/// </summary>
		private int[] counters;
		private string[] counterNames;
		private CountingMap<string, int> counterSlots;
		/// <summary>
		/// Index in Y.y() of the counter column; a value below 0 means not yet found, and
		/// FlushPending relies on it in Mode 2.
		/// </summary>
		private int keyColumn;

		public override void LoadTokens(NameValueTable b)
		{
			base.LoadTokens(b);
			if (akh)
			{
				KeyCursor e = ajz.y();
				for (string f; e.wD() ; )
				{
					f = (string)e.wf();
					// Example: key 'items[0]' sets both flags, while '[0]' sets only
					// ExpectingRoot, because its '[' is at index 0 and IndexOf must exceed 0.
					if (!ExpectingRoot && f.EndsWith("]"))
					{
						ExpectingRoot = true;
					}
					if (!PendingArrayRoot && f.IndexOf('[') > 0)
					{
						PendingArrayRoot = true;
					}
				}
			}
		}

		public override void ProcessKey(string b)
		{
			if (((StreamBase)this).r == null)
			{
				base.ProcessKey(b);
				if (Y.d())
				{
					try
					{
						// When PathBuffer is longer than Y.G(), the stack grows; otherwise the
						// path restarts from akf, unless an akp key at a position StreamBase.A
						// accepts continues it.
						if (PathBuffer.W() > Y.G().Length)
						{
							if (akp || ako)
							{
								int e = akn.G() - 2;
								if (akn.N(e).Equals("["))
								{
									PushBracket("[", FacebookConnector.Strings.vO(akn.O(e)), "]");
								}
								else
								{
									// An empty segment still records a mark, so the Pop in
									// EndToken stays paired with this push.
									Push("");
								}
							}
							else
							{
								PushPair("/", b);
							}
						}
						else
						{
							if (akp && StreamBase.A(akn, akn.G() - 1))
							{
								int e = akn.G() - 2;
								if (akn.N(e).Equals("["))
								{
									PushBracket("[", FacebookConnector.Strings.vO(akn.O(e)), "]");
								}
								else
								{
									Push("");
								}
							}
							else
							{
								markTop = -1;
								PathBuffer.C(0);
								Push(base.V.d(akf));
							}
						}
						if (IsAggregated && ako)
						{
							OnArrayStart();
						}
					}
					catch (Exception f)
					{
						((StreamBase)this).r = f;
					}
				}
			}
		}

		public override void EndToken(string b)
		{
			if (((StreamBase)this).r == null)
			{
				try
				{
					base.EndToken(b);
					// Empty tokens pop nothing; instead, an empty token at Y.G()'s length advances
					// the counters.
					if (!Strings.IsNullOrEmpty(b))
					{
						Pop();
					}
					if (IsAggregated && Y.d() && Strings.IsNullOrEmpty(b) && akf.W() == Y.G().Length)
					{
						UpdateCounters(false);
					}
				}
				catch (Exception e)
				{
					((StreamBase)this).r = e;
				}
			}
		}

		protected internal override void ProcessValue(string b)
		{
			if (ExpectingRoot && Strings.IsNullOrEmpty(b))
			{
				// Example: PathBuffer path 'tags' with last akn index 2 looks up 'tags[2]'.
				int e = akn.G() - 1;
				string f = base.V.d(PathBuffer) + "[" + akn.O(e) + "]";
				if (ajz.ContainsKey(f))
				{
					Y.M(f, (string)ajz.M(f), h);
				}
			}
			if (PendingArrayRoot)
			{
				string z = base.V.d(PathBuffer);
				if (ajz.ContainsKey(z))
				{
					Y.M(z, (string)ajz.M(z), h);
					// A mapped PathBuffer path returns early, skipping the m branch; tv runs only
					// when the path has '[' past its start and its length differs from akf.W().
					if (z.IndexOf("[") > 0 && z.Length != akf.W())
					{
						base.tv(b, true);
					}
					return;
				}
			}
			// Under R, paths listed in aka go to base.ProcessValue; mapped paths go to tv alone,
			// and any other path is written to Y before tv.
			if (m && Y.d())
			{
				if (base.R && aka.Contains(Y.G()))
				{
					base.ProcessValue(b);
					return;
				}
				string ab = base.V.d(PathBuffer);
				if (akh && ajz.ContainsKey(ab))
				{
					base.tv(b, true);
					return;
				}
				Y.P(ab, h);
			}
			base.tv(b, true);
		}

		protected internal override void FlushPending()
		{
			while (Y.q())
			{
				l();
				IParameterBag b = akm.iL();
				b.wg(true);
				b.wU(Y.C());
				b.wX(Y.y());
				// A row is sent when Mode is not 2, indexPrefix is empty, or keyColumn is known
				// and its value non-empty; otherwise the row is skipped and the loop moves on.
				if (((Mode != 2) || FacebookConnector.Strings.IsNullOrEmpty(indexPrefix) || ((keyColumn >= 0) && (!FacebookConnector.Strings.IsNullOrEmpty(b.wf(keyColumn))))))
				{
					if (base.M == null)
					{
						akm.iU();
					}
					else
					{
						base.M.h(akm);
					}
				}
			}
		}

		/// <summary>
		/// Saves PathBuffer.W() before appending so Pop can pass it to PathBuffer.C; e.g. 'a' then
		/// PushBracket('[', '3', ']') gives 'a[3]', and Pop returns to 'a'.
		/// </summary>
		private void Push(string b)
		{
			markTop++;
			markStack[markTop] = PathBuffer.W();
			PathBuffer.Append(b);
		}

		private void PushPair(string b, string e)
		{
			markTop++;
			markStack[markTop] = PathBuffer.W();
			PathBuffer.Append(b).Append(e);
		}

		private void PushBracket(string b, string e, string f)
		{
			markTop++;
			markStack[markTop] = PathBuffer.W();
			PathBuffer.Append(b).Append(e).Append(f);
		}

		private void Pop()
		{
			if (markTop >= 0)
			{
				PathBuffer.C(markStack[markTop]);
				markTop--;
			}
		}

		private void OnArrayStart()
		{
			UpdateCounters(false);
		}

		private void UpdateCounters(bool b)
		{
			// Does nothing unless IsAggregated is set, Mode is nonzero, and PathBuffer.W() equals
			// Y.G()'s length or, under R, Y.G() is listed in aka.
			if (IsAggregated && Mode != 0)
			{
				if (PathBuffer.W() == Y.G().Length || (base.R && aka.Contains(Y.G())))
				{
					if (Mode == 2)
					{
						// Under R, an empty PathBuffer falls back to akf's path.
						string e = PathBuffer.W() == 0 && base.R ? base.V.d(akf) : base.V.d(PathBuffer);
						int f = e.Length;
						// Paths shorter than rootLength change nothing; a path of exactly
						// rootLength advances the outer count, and a longer path at Y.G()'s length
						// advances the inner count and writes both counts.
						if (f >= rootLength)
						{
							if (f == rootLength)
							{
								counters[0]++;
							}
							else
							{
								if ((e.Length + (b ? 2 : 0)) == Y.G().Length)
								{
									// Writes the outer count under indexPrefix plus KeyName, using
									// ajz's mapped name if there is one.
									if (!FacebookConnector.Strings.IsNullOrEmpty(indexPrefix))
									{
										string z = e.ToString() + "/" + indexPrefix + KeyName;
										if (ajz.ContainsKey(z))
										{
											Y.M(z, (string)ajz.M(z), FacebookConnector.Strings.vO(counters[0]));
										}
										else
										{
											Y.M(z, indexPrefix + KeyName, FacebookConnector.Strings.vO(counters[0]));
										}
									}
									counters[1]++;
									string ab = e + "/" + KeyName;
									if (ajz.ContainsKey(ab))
									{
										string ac = (string)ajz.M(ab);
										Y.M(ab, ac, FacebookConnector.Strings.vO(counters[1]));
										// keyColumn is taken only from the first counter column
										// found in Y.y(), for FlushPending's Mode 2 check.
										if ((keyColumn < 0) && Y.y().ContainsKey(ac))
										{
											keyColumn = (int)Y.y().M(ac);
										}
									}
									else
									{
										Y.M(ab, KeyName, FacebookConnector.Strings.vO(counters[1]));
										if ((keyColumn < 0) && Y.y().ContainsKey(KeyName))
										{
											keyColumn = (int)Y.y().M(KeyName);
										}
									}
								}
								else
								{
									// Otherwise a path ad is built from e before its last '/' plus
									// StreamBase.L; only if it equals Y.G() are both counts
									// written under ad.
									string ad = StringHelper.u(e, 0, e.LastIndexOf("/")) + "/" + StreamBase.L;
									if (Y.G().Equals(ad))
									{
										if (!FacebookConnector.Strings.IsNullOrEmpty(indexPrefix))
										{
											string z = Y.G() + "/" + indexPrefix + KeyName;
											if (ajz.ContainsKey(z))
											{
												Y.M(z, (string)ajz.M(z), FacebookConnector.Strings.vO(counters[0]));
											}
											else
											{
												Y.M(z, indexPrefix + KeyName, FacebookConnector.Strings.vO(counters[0]));
											}
										}
										counters[1]++;
										string ab = ad + "/" + KeyName;
										if (ajz.ContainsKey(ab))
										{
											string ac = (string)ajz.M(ab);
											Y.M(ab, ac, FacebookConnector.Strings.vO(counters[1]));
											if ((keyColumn < 0) && Y.y().ContainsKey(ac))
											{
												keyColumn = (int)Y.y().M(ac);
											}
										}
										else
										{
											Y.M(ab, KeyName, FacebookConnector.Strings.vO(counters[1]));
											if ((keyColumn < 0) && Y.y().ContainsKey(KeyName))
											{
												keyColumn = (int)Y.y().M(KeyName);
											}
										}
									}
								}
							}
						}
					}
					else if (Mode == 1)
					{
						int ae;
						// A new Y.G() path takes the next slot, growing the arrays when they are
						// full; its count starts at zero and its name is built with KeyBuilder.X
						// and separator.
						if (!counterSlots.ContainsKey(Y.G()))
						{
							ae = counterSlots.C();
							if (ae >= counters.Length)
							{
								GrowCounters();
							}
							counterSlots.k(Y.G(), ae);
							counters[ae] = 0;
							counterNames[ae] = FacebookConnector.KeyBuilder.X(Y.G(), separator, base.R) + separator + KeyName;
							if (base.R)
							{
								// Under R, a name that clashes with an earlier slot is rebuilt
								// with KeyBuilder.w, so no two counters share a name.
								for (int ah = ae - 1; ah >= 0; ah--)
								{
									if (counterNames[ae].Equals(counterNames[ah]))
									{
										counterNames[ae] = FacebookConnector.KeyBuilder.w(Y.G(), separator, base.R, true) + separator + KeyName;
										break;
									}
								}
							}
						}
						else
						{
							ae = counterSlots.H(Y.G());
						}
						counters[ae]++;
						string ab;
						if (base.R && aka.Contains(Y.G()))
						{
							ab = Y.G() + "/" + KeyName;
						}
						else
						{
							ab = base.V.d(PathBuffer) + "/" + KeyName;
						}
						// A name mapped in ajz takes precedence over the generated counter name.
						if (ajz.ContainsKey(ab))
						{
							Y.M(ab, (string)ajz.M(ab), FacebookConnector.Strings.vO(counters[ae]));
						}
						else
						{
							Y.M(ab, counterNames[ae], FacebookConnector.Strings.vO(counters[ae]));
						}
					}
				}
			}
		}

		private void GrowCounters()
		{
			// Doubles the capacity, e.g. 4 slots become 8, and copies the first counterSlots.C()
			// slots of both arrays.
			int b = counters.Length * 2;
			int[] e = new int[b];
			string[] f = new string[b];
			for (int z = 0; z < counterSlots.C(); z++)
			{
				e[z] = counters[z];
				f[z] = counterNames[z];
			}
			counters = e;
			counterNames = f;
		}
	}
}

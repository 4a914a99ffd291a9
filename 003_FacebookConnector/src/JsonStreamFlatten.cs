/*
 * Flattens nested JSON into path-named entries of Y, so LoadTokens rejects element maps outright.
 * ProcessKey drives two structures: aggregate, started for keys deeper than Y.G() or from the
 * Output prefix, and Output, a stack of path segments kept by PushOutput and PopOutput. AppendText
 * collects scalar text into Builder. EndToken hands that text to the aggregate or writes Output,
 * pops one segment per non-empty token and clears Builder. maxLevel gates which array indices are
 * pushed or written, and every write passes through WriteToken, so a subclass can redirect it.
 */
using System;
using System.Data.SqlTypes;
namespace FacebookConnector
{
	internal class JsonStreamFlatten : JsonStream
	{
		protected internal int maxLevel;
		protected internal bool IsArray;
		protected internal AggregateState aggregate;
		protected internal TextBuilder Builder;
		protected internal TextBuilder Output;
		/// <summary>
		/// outputTop is -1 when nothing is pushed; each slot holds Output.W() as it was before its
		/// push.
		/// </summary>
		private int[] outputMarks;
		private int outputTop;

		public override CountingMap<string, string> GetMap()
		{
			CountingMap<string, string> e = base.Y.M();
			return e;
		}

		public override void LoadTokens(NameValueTable e)
		{
			throw new FilterException("JsonStreamFlatten", "ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
		}

		public override void AppendText(string e)
		{
			base.AppendText(e);
			try
			{
				if (!aggregate.G())
				{
					Builder.Append(e);
				}
			}
			catch (Exception f)
			{
				((StreamBase)this).r = f;
			}
		}

		public override void ProcessKey(string e)
		{
			if (((StreamBase)this).r == null)
			{
				base.ProcessKey(e);
				if (!base.Y.d())
				{
					return;
				}
				// With R set, an akp key whose akf matches Y.G()'s length is left to the base
				// class.
				if (R && akp && base.Y.d() && (akf.W() == base.Y.G().Length))
				{
					return;
				}
				try
				{
					if (!aggregate.G())
					{
						if (ako && !IsArray)
						{
							if (akf.W() > base.Y.G().Length)
							{
								aggregate.E(akf.ToString());
							}
						}
						else
						{
							if (akp)
							{
								if (akf.W() > base.Y.G().Length)
								{
									aggregate.E(akf.ToString());
									// A nonzero maxLevel seeds Output: the full akf path on the
									// first push, later only '/' plus the token just below the top
									// of akn.
									if (IsLimited())
									{
										if (Output.W() > 0)
										{
											PushOutput("/" + akn.N(akn.G() - 2));
										}
										else
										{
											PushOutput(akf.ToString());
										}
									}
								}
							}
						}
					}
					else
					{
						if (Output.W() > 0)
						{
							if (akp || ako)
							{
								// Steps f down past the entries StreamBase.M accepts to reach the
								// enclosing container, then pushes its '[index]' or an empty mark
								// so PopOutput stays paired.
								int f = akn.G() - 2;
								while (StreamBase.M(akn, f))
								{
									f--;
								}
								if (WithinLevel(akn.O(f)))
								{
									if (akn.N(f).Equals("["))
									{
										PushOutput("[" + akn.O(f) + "]");
									}
									else
									{
										PushOutput("");
									}
									// Only while aggregate.l() is below 2 does the Output path
									// restart the aggregate.
									if (aggregate.l() < 2)
									{
										if (ako && !IsArray)
										{
											aggregate.E(Output.ToString());
										}
										else
										{
											if (akp && IsLimited())
											{
												aggregate.E(Output.ToString());
											}
										}
									}
								}
								else
								{
									// An index past maxLevel drops the whole Output prefix.
									outputTop = -1;
									Output.C(0);
								}
							}
							else
							{
								PushOutput("/" + e);
							}
						}
					}
					if (!aggregate.G())
					{
						if (akp)
						{
							aggregate.M(akn.N(akn.G() - 2));
						}
						else
						{
							if (ako)
							{
								aggregate.q(akn.N(akn.G() - 2));
							}
						}
					}
				}
				catch (Exception p)
				{
					((StreamBase)this).r = p;
				}
			}
		}

		public override void EndToken(string e)
		{
			try
			{
				bool f = FacebookConnector.Strings.IsNullOrEmpty(e);
				if (!aggregate.G())
				{
					if (e.Equals("]"))
					{
						aggregate.u();
						if (aggregate.d())
						{
							WriteToken(aggregate.x(), aggregate.F());
							aggregate.A();
							y = false;
						}
					}
					else
					{
						if (e.Equals("}"))
						{
							aggregate.j();
							if (aggregate.d())
							{
								WriteToken(aggregate.x(), aggregate.F());
								aggregate.A();
							}
						}
						else
						{
							if (f || (akn.F() != 0 && akn.F() != 1))
							{
								// Scalars write Output directly; an empty token appends the last
								// index, e.g. Output 'a/b' at index 1 gives 'a/b[1]' when maxLevel
								// is negative or above 1.
								if (aggregate.l() < 2 && (Output.W() > 0))
								{
									if (f)
									{
										int p = akn.O(akn.G() - 1);
										if (WithinLevel(p))
										{
											WriteToken(Output.ToString() + "[" + p + "]", h);
										}
									}
									else
									{
										WriteToken(Output.ToString(), h);
									}
								}
								if (!aggregate.d())
								{
									aggregate.T(e, Builder.ToString());
								}
							}
						}
					}
				}
				else
				{
					// While aggregate.G() holds, an empty token at Y.G()'s length writes akf plus
					// its index.
					if (f && (akf.W() == base.Y.G().Length))
					{
						int p = akn.O(akn.G() - 1);
						if (WithinLevel(p))
						{
							WriteToken(akf.ToString() + "[" + p + "]", h);
						}
					}
				}
				// Empty tokens leave Output untouched; others remove the last pushed segment.
				if (!f)
				{
					PopOutput();
				}
				base.EndToken(e);
			}
			catch (Exception z)
			{
				((StreamBase)this).r = z;
			}
			finally
			{
				// Builder is cleared after every token, even on error, so its text never spans two
				// tokens.
				Builder.C(0);
			}
		}

		protected internal override void ProcessValue(string e)
		{
			string f = base.V.d(akf);
			// Stores h in akk when akl is unset and the value's path equals ake; base.ProcessValue
			// is never called from here.
			if (!akl && !FacebookConnector.Strings.IsNullOrEmpty(ake) && ake.Equals(f))
			{
				akk = h;
			}
			if (base.Y.d() && aggregate.G())
			{
				base.Y.P(akf.ToString(), h);
			}
		}

		/// <summary>
		/// Single exit for flattened entries, so overriding it changes every write this class
		/// makes.
		/// </summary>
		protected internal virtual void WriteToken(string e, string f)
		{
			base.Y.P(e, f);
		}

		private bool IsLimited()
		{
			// A zero maxLevel turns off the Output seeding in ProcessKey, and it also makes
			// WithinLevel false for every index of 0 or more.
			bool e = maxLevel != 0;
			return e;
		}

		private bool WithinLevel(int e)
		{
			// A negative maxLevel accepts every index; maxLevel 3 accepts 0, 1 and 2 and rejects
			// 3.
			bool f = maxLevel < 0 || e < maxLevel;
			return f;
		}

		private void PushOutput(string e)
		{
			// Saves the mark before appending, so PopOutput can pass it to Output.C and undo
			// exactly this segment.
			outputTop++;
			outputMarks[outputTop] = Output.W();
			Output.Append(e);
		}

		private void PopOutput()
		{
			if (outputTop >= 0)
			{
				Output.C(outputMarks[outputTop]);
				outputTop--;
			}
		}
	}
}

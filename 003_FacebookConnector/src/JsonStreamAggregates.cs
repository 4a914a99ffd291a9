/*
 * Extends the indexed JSON stream with aggregate capture. A path found in ajz starts an aggregate
 * in ProcessKey, later tokens feed it, and EndToken writes the result into Y under the mapped ajz
 * name. When akh is set, LoadTokens fills pendingKeys with every ajz key, and ProcessValue removes
 * each path as a plain value reaches it. Tracking stops once no keys remain. lastText and
 * IsKeyPending carry state from AppendText into one EndToken call and are cleared there;
 * exceptions go to r, and every override except ProcessValue does nothing once r is set.
 */
using System;
using System.Data.SqlTypes;
using System.Collections.Generic;
namespace FacebookConnector
{
	internal class JsonStreamAggregates : JsonStreamIndexed
	{
		/// <summary>
		/// True only between EndToken's aggregate.T call and its finally block, which includes
		/// base.EndToken; at all other times it is false.
		/// </summary>
		internal bool IsKeyPending;
		private bool forceTracking;
		private bool trackPending;
		private NameValueTable pendingKeys;
		private AggregateState aggregate;
		private string lastText;

		public override void LoadTokens(NameValueTable b)
		{
			base.LoadTokens(b);
			if (akh)
			{
				// Values are left empty; pendingKeys serves as a set of the ajz paths not yet met.
				pendingKeys = new NameValueTable(ajz.G());
				KeyCursor e = ajz.y();
				for (string f; e.wD() ; )
				{
					f = (string)e.wf();
					pendingKeys.O(f, "");
				}
				trackPending = true;
			}
			else
			{
				trackPending = false;
			}
		}

		public override void AppendText(string b)
		{
			if (((StreamBase)this).r == null)
			{
				base.AppendText(b);
				try
				{
					if (!aggregate.G())
					{
						lastText = b;
					}
				}
				catch (Exception e)
				{
					((StreamBase)this).r = e;
				}
			}
		}

		public override void ProcessKey(string b)
		{
			if (((StreamBase)this).r == null)
			{
				base.ProcessKey(b);
				// Without Y.d(), keys are ignored unless forceTracking is set.
				if (!Y.d() && !forceTracking)
				{
					return;
				}
				if (akp && (akf.W() == Y.G().Length) && !StreamBase.M(akn, akn.G() - 1))
				{
					return;
				}
				try
				{
					if (trackPending)
					{
						if (akp || ako)
						{
							string e = ((JsonStream)this).V.d(akf);
							if (ajz.ContainsKey(e))
							{
								if (aggregate.G() || !aggregate.x().StartsWith(e))
								{
									aggregate.E(e);
									// Dropping pendingKeys stops ProcessValue from removing keys
									// once an aggregate has begun.
									pendingKeys = null;
								}
							}
							else
							{
								// Falls back to the path with '/' and StreamBase.L appended, but
								// only while aggregate.G() holds and ako is set or StreamBase.M
								// accepts the top of akn.
								if (aggregate.G() && (ako || StreamBase.M(akn, akn.G() - 1)) && ajz.ContainsKey(e + "/" + StreamBase.L))
								{
									e = e + "/" + StreamBase.L;
									aggregate.E(e);
									pendingKeys = null;
								}
							}
							if (PendingArrayRoot)
							{
								string f = ((JsonStream)this).V.d(PathBuffer);
								if (ajz.ContainsKey(f))
								{
									if (aggregate.G() || !aggregate.x().Equals(f))
									{
										aggregate.E(f);
										pendingKeys = null;
									}
								}
							}
						}
						// Feeds the opening token just below the top of akn to the aggregate: M
						// for akp, q for ako.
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
				}
				catch (Exception z)
				{
					((StreamBase)this).r = z;
				}
			}
		}

		public override void EndToken(string b)
		{
			if (((StreamBase)this).r == null)
			{
				try
				{
					if (!aggregate.G())
					{
						// A closing bracket or brace ends a level; when aggregate.d() then holds,
						// the result is written under ajz's mapped name and A() resets the
						// aggregate.
						if (b.Equals("]"))
						{
							aggregate.u();
							if (aggregate.d())
							{
								Y.M(aggregate.x(), (string)ajz.M(aggregate.x()), aggregate.F());
								aggregate.A();
								((JsonStream)this).y = false;
							}
						}
						else
						{
							if (b.Equals("}"))
							{
								aggregate.j();
								if (aggregate.d())
								{
									Y.M(aggregate.x(), (string)ajz.M(aggregate.x()), aggregate.F());
									aggregate.A();
								}
							}
							else
							{
								// An empty token, or an akn.F() other than 0 or 1, hands the token
								// and the text from the last AppendText to aggregate.T.
								if (FacebookConnector.Strings.IsNullOrEmpty(b) || (akn.F() != 0 && akn.F() != 1))
								{
									if (!aggregate.d())
									{
										aggregate.T(b, lastText);
										IsKeyPending = true;
									}
								}
							}
						}
					}
					base.EndToken(b);
				}
				catch (Exception e)
				{
					((StreamBase)this).r = e;
				}
				finally
				{
					// Clearing in finally means lastText never spans two tokens, even after an
					// exception.
					lastText = null;
					IsKeyPending = false;
				}
			}
		}

		protected internal override void ProcessValue(string b)
		{
			if (IsKeyPending && FacebookConnector.Strings.IsNullOrEmpty(b))
			{
				// During EndToken's pending scalar, an empty value emits the indexed entry, e.g.
				// PathBuffer path 'tags' at index 2 looks up 'tags[2]'; base.ProcessValue is
				// skipped here.
				if (ExpectingRoot)
				{
					int e = akn.G() - 1;
					string f = ((JsonStream)this).V.d(PathBuffer) + "[" + akn.O(e) + "]";
					if (ajz.ContainsKey(f))
					{
						Y.M(f, (string)ajz.M(f), h);
					}
				}
			}
			else
			{
				// Removes both the akf path and the PathBuffer path; once the set is empty,
				// pendingKeys and trackPending are cleared, so ProcessKey skips its lookups from
				// then on.
				if (trackPending && pendingKeys != null && pendingKeys.G() > 0)
				{
					string z = ((JsonStream)this).V.d(akf);
					if (pendingKeys.ContainsKey(z))
					{
						pendingKeys.Remove(z);
					}
					if (PendingArrayRoot)
					{
						string ab = ((JsonStream)this).V.d(PathBuffer);
						if (pendingKeys.ContainsKey(ab))
						{
							pendingKeys.Remove(ab);
						}
					}
					if (pendingKeys.G() == 0)
					{
						pendingKeys = null;
						trackPending = false;
					}
				}
				base.ProcessValue(b);
			}
		}
	}
}

/*
 * Extends the indexed flattener so that a value whose path is a listed key is gathered whole
 * instead of being split into columns. OnStartValue opens an entry in rowState when the current
 * path matches a key. OnPropertyName and OnEndValue then feed that entry names and values. A
 * closing bracket or brace that makes rowState.r() true sends the gathered result to aio.v under
 * the key's mapped column. OnValue strikes keys off pendingColumns as values arrive.
 */
using System;
using System.Collections.Generic;


namespace GoogleCalendarProvider
{
	internal class JsonAggregateFlattener : JsonIndexedFlattener
	{
		private bool alwaysTrack;
		private bool trackingColumns;
		private ObjectDictionary pendingColumns;
		private bn rowState;
		private string lastPropertyName;
		internal bool KeyPending;

		/// <summary>
		/// The base scan runs first so its flags are set before the keys of w are copied; when y is
		/// false no columns are tracked.
		/// </summary>
		public override void ScanKeys(ObjectDictionary map)
		{
			base.ScanKeys(map);
			NodeEnumerator i;
			
			if (y)
			{
				this.pendingColumns = new ObjectDictionary(w.U());
				i = w.H();
				while (i.bO()) this.pendingColumns.H((string)i.bi(), "");
				
				trackingColumns = true;
			}
			else trackingColumns = false;
		}

		public override void OnPropertyName(string name)
		{
			if (aig != null) return;

			base.OnPropertyName(name);

			try
			{
				// The name is kept only while rowState.e() is false, so OnEndValue can pair it
				// with the next value; it is cleared after every value.
				if (!rowState.e()) lastPropertyName = name;
			}
			catch (System.Exception exc)
			{
				aig = exc;
			}
		}


		public override void OnStartValue(string txt)
		{
			string i, keyName;

			if (aig != null) return;

			base.OnStartValue(txt);

			if (!aio.p() && !this.alwaysTrack) return;
			if (C && base.O.J() == aio.w().Length && !bA.D(ait, ait.u() - 1)) return;
				
			try
			{
				if (trackingColumns)
				{
					if (C || aiv)
					{
						i = aiu.v(base.O);

						if (w.ContainsKey(i))
						{
							if (rowState.e() || !rowState.L().StartsWith(i))
							{
								rowState.v(i);
								// Once a gathered key starts, the column bookkeeping is dropped,
								// so OnValue stops striking names off.
								pendingColumns = null;
							}
						}
						else if (rowState.e() &&
							(aiv || bA.D(ait, ait.u() - 1)) &&
							w.ContainsKey(i + "/" + bA.aid))
						{
							// Example: a path /a that is not itself a key, where /a plus / plus
							// bA.aid is a key, takes the longer key, and only when rowState.e() is
							// true.
							i = i + "/" + bA.aid;
							rowState.v(i);
							pendingColumns = null;
						}
				
						if (this.HasArrayKey)
						{
							keyName = aiu.v(this.PathBuilder);
							if (w.ContainsKey(keyName))
							{
								if (rowState.e() || !rowState.L().Equals(keyName))
								{
									rowState.v(keyName);
									pendingColumns = null;
								}
							}
						}
					}

					if (!rowState.e())
					{
						if (C)
						{
							rowState.L(ait.n(ait.u() - 2));
						}
						else if (aiv)
						{
							rowState.p(ait.n(ait.u() - 2));
						}
					}
				}
			}
			catch (System.Exception exc)
			{
				aig = exc;
			}
		}

		public override void OnEndValue(string txt)
		{
			if (aig != null) return;

			try
			{
				if (!rowState.e())
				{
					if (txt.Equals("]"))
					{
						rowState.o();
						if (rowState.r())
						{
							aio.v(rowState.L(), (string)w.M(rowState.L()), rowState.K());
							rowState.w();
							h = false;
						}
					}
					else if (txt.Equals("}"))
					{
						rowState.c();
						if (rowState.r())
						{
							aio.v(rowState.L(), (string)w.M(rowState.L()), rowState.K());
							rowState.w();
						}
					}
					else if (ConnectionStringUtil.IsNullOrEmpty(txt) || (ait.B() != 0 && ait.B() != 1))
					{
						if (!rowState.r())
						{
							rowState.T(txt, lastPropertyName);
							// KeyPending is reset in finally, so it is true only while
							// base.OnEndValue runs for this value.
							this.KeyPending = true;
						}
					}
				}

				base.OnEndValue(txt);
			}
			catch (System.Exception exc)
			{
				aig = exc;
			}
			finally
			{
				this.lastPropertyName = null;
				this.KeyPending = false;
			}
		}




		protected internal override void OnValue(string txt)
		{
			int l;
			string s;
			string c;
			
			if (KeyPending && ConnectionStringUtil.IsNullOrEmpty(txt))
			{
				if (this.IsArrayElement)
				{
					l = ait.u() - 1;
					s = aiu.v(this.PathBuilder) + "[" + ait.x(l) + "]";
					// Example: path /tags at index 2 gives /tags[2], which is emitted only if that
					// exact key is listed.
					if (w.ContainsKey(s)) aio.v(s, (string)w.M(s), b);
				}
			}
			else
			{
				if (trackingColumns && this.pendingColumns != null && this.pendingColumns.U() > 0)
				{
					c = aiu.v(base.O);
					if (this.pendingColumns.ContainsKey(c)) this.pendingColumns.Remove(c);

					if (this.HasArrayKey)
					{
						c = aiu.v(this.PathBuilder);
						if (this.pendingColumns.ContainsKey(c)) this.pendingColumns.Remove(c);
					}

					// Example: with /a and /b pending, a value at each empties the set, and
					// tracking stays off until ScanKeys runs again.
					if (this.pendingColumns.U() == 0)
					{
						this.pendingColumns = null;
						this.trackingColumns = false;
					}
				}

				base.OnValue(txt);
			}
		}
	}
}

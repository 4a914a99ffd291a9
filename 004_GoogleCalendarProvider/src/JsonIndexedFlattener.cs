/*
 * Flattens streamed JSON into rows by building the current value's path in PathBuilder. Each start
 * appends a /name or [index] segment, and each close cuts back to the length saved before that
 * segment. OnValue looks the path up in w and hands matching values to aio.v or aio.a, and
 * EmitPending writes each finished row through base.c. When FlattenArrays is set, FlushCounters
 * adds generated counter columns. FlattenMode 2 numbers root items and rows, and FlattenMode 1
 * keeps one counter per distinct row path.
 */
using System;
using System.Data.SqlTypes;

namespace GoogleCalendarProvider
{
	internal class JsonIndexedFlattener : bm
	{
		protected internal bool HasArrayKey;
		protected internal bool IsArrayElement;
		protected internal TextBuffer PathBuilder;
		private int[] pushMarks;
		private int stackPosition;
		protected internal bool FlattenArrays;
		protected internal string KeySuffix;
		private int prefixLength;
		private string rootPrefix;
		protected internal int FlattenMode;
		private string prefixSeparator;
		private int[] counters;
		private string[] prefixes;
		private KeyedRows<string, int> prefixIndex;
		private int keyColumn;

		/// <summary>
		/// Sets IsArrayElement if any key ends with ] and HasArrayKey if any key has [ after its
		/// first character; this scan never clears either flag.
		/// </summary>
		public override void ScanKeys(ObjectDictionary map)
		{
			base.ScanKeys(map);
			NodeEnumerator i;

			if (y)
			{
				i = w.H();
				while (i.bO())
				{
					string keyName = (string)i.bi();
					if (this.IsArrayElement == false && keyName.EndsWith("]")) this.IsArrayElement = true;
					if (this.HasArrayKey == false && keyName.IndexOf('[') > 0) this.HasArrayKey = true;
				}
			}
		}


		public override void OnStartValue(string txt)
		{
			int i;

			if (aig != null) return;

			base.OnStartValue(txt);

			if (!aio.p()) return;
			try
			{
				// A path longer than the row path means the value is nested inside the current
				// row, so a segment is appended; otherwise the path restarts from aiu.v(O).
				if (this.PathBuilder.J() > aio.w().Length)
				{
					if (!base.C && !aiv)
					{
						Push("/", txt);
					}
					else
					{
						// handle arrays
						i = ait.u() - 2;
						// Example: array index 3 appends [3], giving /items[3]; any other
						// enclosing entry pushes an empty segment so the later Pop still has a
						// mark to restore.
						if (ait.n(i).Equals("[")) Push("[", ConnectionStringUtil.ms(ait.x(i)), "]");
						else Push("");
					}
				}
				else
				{
					if (base.C && bA.U(ait, ait.u() - 1))
					{
						i = ait.u() - 2;
						if (ait.n(i).Equals("[")) Push("[", ConnectionStringUtil.ms(ait.x(i)), "]");
						else Push("");
					}
					else{
						// The mark stack is reset together with the buffer, since marks from the
						// previous row would point past the new content.
						stackPosition = -1;
						this.PathBuilder.D(0);
						Push(aiu.v(O));
					}
				}

				if (this.FlattenArrays && aiv) this.FlushCounters();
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
				base.OnEndValue(txt);
				if (!ConnectionStringUtil.IsNullOrEmpty(txt)) Pop();

				if (this.FlattenArrays && aio.p() && ConnectionStringUtil.IsNullOrEmpty(txt) && O.J() == aio.w().Length) FlushCounters(false);
			}
			catch (System.Exception exc)
			{
				aig = exc;
			}
		}




		protected internal override void OnValue(string txt)
		{
			int l;
			string s;
			string c;
			string i;

			// For an array of scalars, each element maps to its own column keyed by path and
			// index, e.g. /ids[0], /ids[1].
			if (this.IsArrayElement && ConnectionStringUtil.IsNullOrEmpty(txt))
			{
				l = ait.u() - 1;
				s = aiu.v(this.PathBuilder) + "[" + ait.x(l) + "]";
				if (w.ContainsKey(s))
				{
					aio.v(s, (string)w.M(s), b);
				}
			}

			if (this.HasArrayKey)
			{
				c = aiu.v(this.PathBuilder);
				if (w.ContainsKey(c))
				{
					aio.v(c, (string)w.M(c), b);
					// A bracketed key that is not the full O path also passes the value on to RA;
					// either way the later steps are skipped.
					if (c.IndexOf("[") > 0 && c.Length != O.J()) base.RA(txt, true);
					return;
				}
			}
			
			if (aih && aio.p())
			{
				if (this.i && aii.Contains(aio.w()))
				{
					base.OnValue(txt);
					return;
				}

				i = aiu.v(this.PathBuilder);
				// Paths are added through aio.a only when y is false or the path is not a listed
				// key.
				if (!y || !w.ContainsKey(i)) aio.a(i, b);
			}
			
			base.RA(txt, true);
		}

		protected internal override void EmitPending()
		{
			while (aio.B())
			{
				M();
				
				HttpHeaderSet d = base.c.dW();

				d.bn(true);	
				d.bG(aio.I());
				d.bW(aio.J());

				// In FlattenMode 2 with a root prefix, a row with no value in keyColumn is dropped
				// before it is written.
				if (FlattenMode == 2 && !ConnectionStringUtil.IsNullOrEmpty(rootPrefix) && (keyColumn < 0 || ConnectionStringUtil.IsNullOrEmpty(d.bb(keyColumn))))
					continue;

				if (this.P == null) base.c.du();
				else this.P.c(base.c);
			}
		}

		private void Push(string tag)
		{
			stackPosition++;
			// The buffer length before the append is saved so Pop can truncate back to it.
			// Example: /root (length 5) plus [3] gives /root[3], and Pop restores /root.
			pushMarks[stackPosition] = this.PathBuilder.J();
			this.PathBuilder.Eh(tag);
		}

		private void Push(string tag, string txt)
		{
			stackPosition++;
			pushMarks[stackPosition] = this.PathBuilder.J();
			this.PathBuilder.Eh(tag).Eh(txt);
		}

		private void Push(string tag, string txt, string tag2)
		{
			stackPosition++;
			pushMarks[stackPosition] = this.PathBuilder.J();
			this.PathBuilder.Eh(tag).Eh(txt).Eh(tag2);
		}

		private void Pop()
		{
			// Popping an empty stack leaves the buffer untouched.
			if (stackPosition < 0) return;
			this.PathBuilder.D(pushMarks[stackPosition]);
			stackPosition--;
		}

		private void FlushCounters()
		{
			FlushCounters(false);
		}

		private void FlushCounters(bool entireRow)
		{
			string value;
			int len;

			string cName1, cName2;
			string column;
			string id2;
			int idHash, j;

			if (!this.FlattenArrays || FlattenMode == 0) return;

			// Counters change only when the path is exactly at the row path, or when i is set and
			// the row path is in aii.
			if (this.PathBuilder.J() != aio.w().Length && (!this.i || !aii.Contains(aio.w()))) return;

			if (FlattenMode == 2)
			{
				value =  this.PathBuilder.J() == 0 && this.i ? aiu.v(O) : aiu.v(this.PathBuilder);
				
				len = value.Length;
				if (len < prefixLength) return;
				// counters[0] counts values at exactly prefixLength and counters[1] counts rows,
				// each written as text through ConnectionStringUtil.ms. Example: with counters at
				// 2 and 4, the next row gets 5 under value/KeySuffix and 2 under the rootPrefix
				// column.
				if (len == prefixLength) counters[0]++;
				else if (value.Length + (entireRow ? 2 : 0) == aio.w().Length)
				{
					if (!ConnectionStringUtil.IsNullOrEmpty(rootPrefix))
					{
						cName1 = value.ToString() + "/" + rootPrefix + KeySuffix;
						if (w.ContainsKey(cName1)) aio.v(cName1, (string)w.M(cName1), ConnectionStringUtil.ms(counters[0]));
						else aio.v(cName1, rootPrefix + KeySuffix, ConnectionStringUtil.ms(counters[0]));
					}

					counters[1]++;
					cName2 = value + "/" + KeySuffix;
					if (w.ContainsKey(cName2))
					{
						column = (string)w.M(cName2);
						aio.v(cName2, column, ConnectionStringUtil.ms(counters[1]));
						// The column index is looked up only while keyColumn is negative, so the
						// first one found is kept for EmitPending.
						if (keyColumn < 0 && aio.J().ContainsKey(column))
							keyColumn = (int)aio.J().M(column);
					}
					else
					{
						aio.v(cName2, KeySuffix, ConnectionStringUtil.ms(counters[1]));
						if (keyColumn < 0 && aio.J().ContainsKey(KeySuffix))
							keyColumn = (int)aio.J().M(KeySuffix);
					}
				}
				else
				{
					// Otherwise the parent of value plus / and bA.aid must equal the row path, and
					// the same two columns are then written under that parent.
					id2 = StringHelper2.Substring(value, 0, value.LastIndexOf("/")) + "/" + bA.aid;

					if (aio.w().Equals(id2))
					{
						if (!ConnectionStringUtil.IsNullOrEmpty(rootPrefix))
						{
							cName1 = aio.w() + "/" + rootPrefix + KeySuffix;
							if (w.ContainsKey(cName1)) aio.v(cName1, (string)w.M(cName1), ConnectionStringUtil.ms(counters[0]));
							else aio.v(cName1, rootPrefix + KeySuffix, ConnectionStringUtil.ms(counters[0]));
						}

						counters[1]++;
						cName2 = id2 + "/" + KeySuffix;
						if (w.ContainsKey(cName2))
						{
							column = (string)w.M(cName2);
							aio.v(cName2, column, ConnectionStringUtil.ms(counters[1]));
							if (keyColumn < 0 && aio.J().ContainsKey(column))
								keyColumn = (int)aio.J().M(column);
						}
						else
						{
							aio.v(cName2, KeySuffix, ConnectionStringUtil.ms(counters[1]));
							if (keyColumn < 0 && aio.J().ContainsKey(KeySuffix))
								keyColumn = (int)aio.J().M(KeySuffix);
						}
					}
				}
			}
			else if (FlattenMode == 1)
			{
				if (!this.prefixIndex.ContainsKey(aio.w()))
				{
					// A new row path takes the next free slot, equal to the count already in
					// prefixIndex; the arrays grow first if that slot is past their end.
					idHash = this.prefixIndex.g();

					if (idHash >= counters.Length) GrowCounters();
					
					this.prefixIndex.x(aio.w(), idHash);
					counters[idHash] = 0;
					this.prefixes[idHash] = xn.I(aio.w(), prefixSeparator, this.i) + prefixSeparator + KeySuffix;
					
					if (this.i)
					{
						// If an earlier slot already produced the same prefix, this one is rebuilt
						// with xn.d so the two column names differ.
						for (j = idHash - 1; j >= 0; j--)
						{
							if (this.prefixes[idHash].Equals(this.prefixes[j]))
							{
								this.prefixes[idHash] =
									xn.d(aio.w(),
												  prefixSeparator,
												  this.i,
												  true
												  )
									+ prefixSeparator + KeySuffix;
								break;
							}
						}
					}
				}
				else idHash = this.prefixIndex.D(aio.w());

				// Example: the first row at /a/b creates slot 0 and writes 1, and the next row
				// there writes 2.
				counters[idHash]++;

				if (this.i && aii.Contains(aio.w()))
					cName1 = aio.w() + "/" + KeySuffix;
				else cName1 = aiu.v(this.PathBuilder) + "/" + KeySuffix;

				if (w.ContainsKey(cName1))
				{
					aio.v(cName1, (string)w.M(cName1), ConnectionStringUtil.ms(counters[idHash]));
				}
				else
				{
					aio.v(cName1, this.prefixes[idHash], ConnectionStringUtil.ms(counters[idHash]));
				}
			}
		}

		private void GrowCounters()
		{
			// Both arrays double together and only the slots in use are copied, e.g. 4 grows to 8.
			int l = (counters.Length * 2);
			int[] j = new int[l];
			string[] c = new string[l];
			for (int i = 0; i < this.prefixIndex.g(); i++)
			{
				j[i] = counters[i];
				c[i] = this.prefixes[i];
			}
			counters = j;
			this.prefixes = c;
		}
	}
}

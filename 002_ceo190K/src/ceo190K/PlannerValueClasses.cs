using System;
using System.Collections;
using System.Collections.Generic;

namespace ceo190K
{
	internal class TruthValue : PlannerConstant
	{
		public static TruthValue j(Idr left, Idr right)
		{
			TruthValue result;
			// Conjunction: if either side is K the result is K; both must be P to give P; every
			// other mix is g.
			if (left.Equals(TruthValue.K) || right.Equals(TruthValue.K))
			{
				result = TruthValue.K;
			}
			else if (left.Equals(TruthValue.P) && right.Equals(TruthValue.P))
			{
				result = TruthValue.P;
			}
			else
			{
				result = TruthValue.g;
			}
			return result;
		}

		public static TruthValue r(Idr left, Idr right)
		{
			TruthValue result;
			// Disjunction: both sides must be K to give K; either side P gives P; otherwise g.
			if (left.Equals(TruthValue.K) && right.Equals(TruthValue.K))
			{
				result = TruthValue.K;
			}
			else if (left.Equals(TruthValue.P) || right.Equals(TruthValue.P))
			{
				result = TruthValue.P;
			}
			else
			{
				result = TruthValue.g;
			}
			return result;
		}

		private TruthValue() : base(null, null)
		{
		}

		private TruthValue(bool value) : base(value, value ? "true" : "false")
		{
		}

		public override string ToString()
		{
			return (this.Fe() == null) ? PlannerConstant.Y.ToString() : base.ToString();
		}

		public override Idr bF()
		{
			// Produces a new instance with the same state, not one of the shared static values.
			return (this.Fe() == null) ? new TruthValue() : new TruthValue((bool)this.Fe());
		}

		public override int GetHashCode()
		{
			// The three states hash to distinct fixed values: unknown to -int.MaxValue, true to
			// int.MaxValue, false to zero.
			return (this.Fe() == null) ? -int.MaxValue : ((bool)this.Fe() ? int.MaxValue : 0);
		}

		public static TruthValue K = new TruthValue(true);

		public static TruthValue P = new TruthValue(false);

		public static TruthValue g = new TruthValue();
	}

	internal abstract class INP : INu, INE, Idj, Idt, INm, IList<Idr>, ICollection<Idr>, IEnumerable<Idr>, IEnumerable, Idr
	{
		public static INY Y(bool ignoreSize, string name, Idj owner, int[] weights, int[] nullWeights)
		{
			return new INY(ignoreSize, name, owner, weights, nullWeights);
		}

		protected INP(string name, Idj owner, bool ignoreSize, int[] weights, int[] nullWeights) : base(INP.counter++)
		{
			this.owner = owner;
			this.ignoreSize = ignoreSize;
			this.name = name;
			this.weights = weights;
			this.nullWeights = nullWeights;
		}

		protected INP(string name, Idj owner) : this(name, owner, false, null, null)
		{
		}

		private int[] PadWithOnes(int[] values)
		{
			int[] result;
			// An array at least as long as the list is returned as is, not copied; a shorter or
			// null one is replaced by a new array.
			if (values != null && values.Length >= this.Size())
			{
				result = values;
			}
			else
			{
				int[] array = new int[this.Size()];
				for (int i = 0; i < ((values != null) ? values.Length : 0); i++)
				{
					array[i] = values[i];
				}
				int j = (values != null) ? values.Length : 0;
				while (j < array.Length)
				{
					array[j] = 1;
					j++;
				}
				result = array;
			}
			return result;
		}

		protected bool x()
		{
			return this.ignoreSize;
		}

		protected int[] r()
		{
			return this.weights;
		}

		protected int[] I()
		{
			return this.nullWeights;
		}

		public void FU(object value)
		{
		}

		public bool Fy(object value)
		{
			bool result;
			if (value == null)
			{
				result = false;
			}
			else
			{
				using (ICursor<INE> itE = this.FF().GetCursor())
				{
					while (itE.MoveNext())
					{
						INE ine = itE.Current;
						if (((Idt)ine).Fy(value))
						{
							return true;
						}
					}
				}
				result = false;
			}
			return result;
		}

		public bool Fy(SimpleList<object> values)
		{
			bool result;
			if (values == null)
			{
				result = false;
			}
			else
			{
				using (ICursor<object> itE = values.GetCursor())
				{
					while (itE.MoveNext())
					{
						if (this.Fy(itE.Current))
						{
							return true;
						}
					}
				}
				result = false;
			}
			return result;
		}

		public Idj Fy()
		{
			return this.owner;
		}

		public virtual void tw(INE oldItem, INE newItem)
		{
			if (oldItem == null)
			{
				this.Add(newItem);
			}
			else
			{
				int num = 0;
				using (ICursor<Idr> itE = this.GetCursor())
				{
					while (itE.MoveNext())
					{
						Idr item = itE.Current;
						// Items are matched by reference, and the replacement is inserted at the
						// index where the old item stood; a null old item appends instead.
						if ((object)item == oldItem)
						{
							this.Remove(oldItem);
							this.Insert(num, newItem);
							break;
						}
						num++;
					}
				}
			}
		}

		public bool Fb()
		{
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					if (!((Idj)itE.Current).Fb())
					{
						return false;
					}
				}
			}
			return true;
		}

		public bool Fh()
		{
			return false;
		}

		public bool Fq()
		{
			return false;
		}

		public bool Fn()
		{
			return false;
		}

		public bool Fl()
		{
			return false;
		}

		public bool Fw()
		{
			return this.Fy() != null && this.Fy().Fw();
		}

		public bool Fd()
		{
			return this.Fy() != null && this.Fy().Fd();
		}

		public virtual bool FM()
		{
			return this.Fy() != null && this.Fy().FM();
		}

		public virtual void FF(IPq rows)
		{
		}

		public void Fq(INL context)
		{
			// Missing or short weight arrays are padded with 1 up to the element count, so
			// unweighted positions keep the raw difference. Example: weights {4} on three elements
			// become {4, 1, 1}.
			this.weights = this.PadWithOnes(this.weights);
			this.nullWeights = this.PadWithOnes(this.nullWeights);
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					INE ine = (INE)itE.Current;
					((Idj)ine).Fq(context);
				}
			}
		}

		public Idr Fn(INs context)
		{
			// The copy keeps the size rule and weight arrays but has no owner.
			INm inm = INP.Y(this.ignoreSize, this.name, null, this.weights, this.nullWeights);
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					INE ine = (INE)itE.Current;
					Idr idr = ((Idj)ine).Fn(context);
					inm.FR(idr);
				}
			}
			return inm;
		}

		public Idr Fl(INs context)
		{
			return this;
		}

		public Idr N(INs context)
		{
			// Unlike Fn, this copy never ignores size and is built from each element's Fl result.
			INm inm = INP.Y(false, this.name, null, this.weights, this.nullWeights);
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					INE ine = (INE)itE.Current;
					inm.FR(((Idj)ine).Fl(context));
				}
			}
			return inm;
		}

		public void Fc(object value)
		{
		}

		public void Ft(object value)
		{
		}

		public bool Fc()
		{
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					if (!itE.Current.Fc())
					{
						return false;
					}
				}
			}
			return true;
		}

		public int Fi(Idr other)
		{
			// A null other sorts as greatest; otherwise hash codes are subtracted, which can
			// overflow for large hash values.
			return (other == null) ? int.MaxValue : (this.GetHashCode() - other.GetHashCode());
		}

		public int Fz(INm other)
		{
			int result;
			if (other == null)
			{
				result = int.MaxValue;
			}
			else if (this == other)
			{
				result = 0;
			}
			else
			{
				// Positions are read from both lists up to the shorter list's length.
				for (int i = 0; i < this.Size() && i < other.bc(); i++)
				{
					Idr idr = this.Get(i);
					Idr y = other.Get(i);
					// Element comparison stops at the first differing position. The difference is
					// scaled by that position's weight, and again by its null weight when either
					// side reports Fc. Example: difference 3, weight 2, null weight 5 gives 30.
					int num = idr.Fi(y);
					if (num != 0)
					{
						// The weight arrays are indexed by position, so Fq must have padded them
						// to the list length before comparing.
						num *= this.weights[i];
						if (y.Fc() || idr.Fc())
						{
							num *= this.nullWeights[i];
						}
						return num;
					}
				}
				// With equal prefixes, the size difference decides unless ignoreSize is set, in
				// which case the lists compare equal.
				result = (this.ignoreSize ? 0 : (this.bc() - other.bc()));
			}
			return result;
		}

		public int Ft()
		{
			return Idq.vv.L.G();
		}

		public int Fi()
		{
			return -99;
		}

		public SimpleList<INE> FF()
		{
			SimpleList<INE> inb = new SimpleList<INE>();
			using (ICursor<Idr> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					inb.Add((INE)itE.Current);
				}
			}
			return inb;
		}

		public string Fg()
		{
			return null;
		}

		public string Fa()
		{
			return null;
		}

		public int Fs()
		{
			return this.position;
		}

		public void Fh(int value)
		{
			this.position = value;
		}

		public void Fb(int value)
		{
		}

		public int FX()
		{
			return int.MaxValue;
		}

		public EvdeFen.Sql.ColumnInfo td(int ordinal, int index)
		{
			EvdeFen.Sql.ColumnInfo result;
			if (index >= 0 && index < this.Size())
			{
				result = ((INE)this.Get(index)).td(ordinal, 0);
			}
			else
			{
				string text = this.Fa();
				if (text == null)
				{
					text = "";
				}
				result = new EvdeFen.Sql.MetaInfo(ordinal, "", "", text, text, this.FU(), this.Fg(), 13, 0, this.Size(), 0, 0, false, false, false, true, true, false, false, null, null, null);
			}
			return result;
		}

		public string FU()
		{
			return this.name;
		}

		public Idj[] FJ()
		{
			SimpleList<Idj> inb = new SimpleList<Idj>();
			using (ICursor<INE> itE = this.FF().GetCursor())
			{
				while (itE.MoveNext())
				{
					INE ine = itE.Current;
					foreach (Idj item in ine.FJ())
					{
						inb.Add(item);
					}
				}
			}
			return inb.ToArray(typeof(Idj));
		}

		public bool Fw(Idj other)
		{
			return AL.EqualsIgnoreCase(this.FU(), other.FU()) && Idz.j(this, other);
		}

		public void Fd(Idr value)
		{
		}

		public Idr FP()
		{
			return null;
		}

		public bool FR()
		{
			return false;
		}

		public bool Fv()
		{
			return false;
		}

		public void r(int[] weights, int[] nullWeights)
		{
			this.weights = weights;
			this.nullWeights = nullWeights;
		}

		public virtual void bO(IPq rows)
		{
		}

		private Idj owner;

		private bool ignoreSize;

		private string name;

		private int[] weights;

		private int[] nullWeights;

		private int position = -1;

		private static int counter = 0;
	}

	internal sealed class INC : INP
	{
		public INC(string name, Idj owner) : base(name, owner)
		{
		}

		public static string y = "VALUEOFFUNC";
	}

	internal sealed class INX : INP
	{
		public INX(string name, Idj owner) : base(name, owner)
		{
		}
	}

	internal class INY : INP, INH, INm, IList<Idr>, ICollection<Idr>, IEnumerable<Idr>, IEnumerable, Idr
	{
		public INY(bool ignoreSize, string name, Idj owner, int[] weights, int[] nullWeights) : base(name, owner, ignoreSize, weights, nullWeights)
		{
		}

		protected INY(string name, Idj owner) : base(name, owner)
		{
		}

		public override void FR(Idr item)
		{
			base.FR(item);
			if (item is ICA)
			{
				// Adding an ICA item marks the list as expanding, and the row count becomes the
				// largest hk value among such items, so shorter items are asked for rows past
				// their own count.
				this.expands = true;
				int num = ((ICA)item).hk();
				if (this.rowCount < num)
				{
					this.rowCount = num;
				}
			}
		}

		public override void tw(INE oldItem, INE newItem)
		{
			base.tw(oldItem, newItem);
			// A replacement that is IHH also switches the list to expanding; expansion is never
			// switched off here.
			this.expands = (this.expands || newItem is IHH);
		}

		public override bool FM()
		{
			return this.expands;
		}

		public INH be(bool restart)
		{
			if (!this.FM())
			{
				return restart ? this : null;
			}
			if (restart)
			{
				this.currentRow = 0;
			}
			if (this.currentRow >= this.rowCount)
			{
				return null;
			}
			// Rows are produced one per call; restart resets the cursor to zero. When the list
			// does not expand, restart returns the list itself once and any later call returns
			// null.
			bool flag = this.rowCount > 1;
			INY iny = flag ? INP.Y(this.x(), this.FU(), this.Fy(), this.r(), this.I()) : this;
			INY result;
			// A fresh row object is built only when more than one row exists; with a single row
			// the list itself is returned unchanged, so expanded items are not substituted into
			// it.
			do
			{
				result = iny;
				if (flag)
				{
					result.Clear();
				}
				using (ICursor<Idr> itE = this.GetCursor())
				{
					while (itE.MoveNext())
					{
						Idr idr = itE.Current;
						Idr idr2 = idr;
						if (idr is ICA)
						{
							ICA ica = (ICA)idr;
							idr2 = ica.hw(this.currentRow);
							// When an expanding item reports hz for the current row, the whole row
							// is dropped and the loop advances to the next row; null is returned
							// only if every remaining row is dropped.
							if (ica.hz())
							{
								result = null;
								break;
							}
						}
						if (flag)
						{
							result.FR(idr2);
						}
					}
				}
				this.currentRow++;
			}
			while (this.currentRow < this.rowCount && result == null);
			return result;
		}

		public override void bO(IPq rows)
		{
			if (rows != null && this.FM())
			{
				using (IEnumerator<INH> enumerator = rows.hn().GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						INH inh = enumerator.Current;
						using (IEnumerator<Idr> enumerator2 = inh.GetEnumerator())
						{
							while (enumerator2.MoveNext())
							{
								Idr idr = enumerator2.Current;
								// Any row containing an item that reports hz is passed to hd, and
								// scanning that row stops at the first such item.
								if (idr is ICA && ((ICA)idr).hz())
								{
									rows.hy(inh).hd();
									break;
								}
							}
						}
					}
				}
			}
		}

		private bool expands;

		private int rowCount = 0;

		private int currentRow = 0;
	}
}
